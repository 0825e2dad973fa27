' Writes an incrementing counter value into one named attribute of AutoCAD block references that
' pass a layer filter and a block-name filter. The public properties hold the configuration,
' marked with property-grid attributes, and executeFunction reads them. executeFunction locks the
' document and validates the settings. It then gathers block references either as one filtered
' selection set or one pick at a time, and passes each to writeResult inside a transaction.
' writeResult formats the current counter with prefix, format string and suffix and stores the
' text in the first attribute with a matching tag; the caller advances the counter by the interval
' only when text was written. Every message is chosen in German or English from the short language
' code of CBoxBase.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Xml.Serialization

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Implementation of AutoCAD Script functionality for Attribute-Functions
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class AcScriptObjects_AttributeCountValue

    Inherits CBoxBase


#Region "CUSTOMIZE FUNCTION (tab 1)"

    ''' <summary>
    ''' Block-name filter kept as one string. In manual mode executeFunction turns commas into ';',
    ''' splits on ';' and checks each picked block's name against the parts with isStringPartOfList;
    ''' in filter mode the whole string goes to the selection-set helper.
    ''' </summary>
    Private pBlkNameFilter As String = "*"
    <Browsable(True)>
    <DefaultValue("*")>
    <DisplayName("BlockName-Filter")>
    <Description("Name(s) of Blockreferences this function should work with (wildchar allowed, multiple names separated by ';')." &
                 vbNewLine &
                 "Filter für Blocknamen, Wildchar erlaubt, Mehrfachangaben durch ';' getrennt.")>
    <Category("Function-Details")>
    Public Property BlkNameFilter() As String
        Get
            Return pBlkNameFilter
        End Get
        Set(ByVal value As String)
            ' A blank or whitespace-only entry falls back to '*' so the filter never becomes
            ' empty; other input is stored trimmed, e.g. ' A*;B ' becomes 'A*;B'.
            If value.Trim.Length = 0 Then
                pBlkNameFilter = "*"
            Else
                pBlkNameFilter = value.Trim()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Layer filter with the same storage and splitting rules as the block-name filter; the layer
    ''' is checked before the block name in manual mode.
    ''' </summary>
    Private pLayerNameFilter As String = "*"
    <Browsable(True)>
    <DefaultValue("*")>
    <DisplayName("LayerName-Filter")>
    <Description("Layername(s) of Blockreferences this function should work with (wildchar allowed, multiple names separated by ';')." &
                 vbNewLine &
                 "Filter für Layernamen, Wildchar erlaubt, Mehrfachangaben durch ';' getrennt.")>
    <Category("Function-Details")>
    Public Property LayerNameFilter() As String
        Get
            Return pLayerNameFilter
        End Get
        Set(ByVal value As String)
            ' Blank input reverts to '*' here too, and other input is stored trimmed.
            If value.Trim.Length = 0 Then
                pLayerNameFilter = "*"
            Else
                pLayerNameFilter = value.Trim()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Tag of the attribute to fill. writeResult compares it case-insensitively, and an empty or
    ''' blank tag makes executeFunction stop before any selection.
    ''' </summary>
    Private pAttTag As String = ""
    <Browsable(True)>
    <DefaultValue("")>
    <DisplayName("AttributeName")>
    <Description("Name of the Attribute to apply the value to / Name des Attributs für Wertzuweisung.")>
    <Category("Function-Details")>
    Public Property AttTag() As String
        Get
            Return pAttTag
        End Get
        Set(ByVal value As String)
            pAttTag = value
        End Set
    End Property


    ''' <summary>
    ''' When True, executeFunction prompts for block references one at a time so the pick order sets
    ''' the numbering, and writeResult writes the attribute even if it already holds text.
    ''' </summary>
    Private pSelectManually As Boolean
    <Browsable(True)>
    <DefaultValue(False)>
    <DisplayName("Select manually")>
    <Description("Select manually each entity seperately to define the order for new values" & vbNewLine &
    "Manuelles Selektieren Element-by-Element, um die Sortierung damit zu bestimmen.")>
    <Category("Function-Details")>
    Public Property SelectManually() As Boolean
        Get
            Return pSelectManually
        End Get
        Set(ByVal value As Boolean)
            pSelectManually = value
        End Set
    End Property


    ''' <summary>
    ''' First value written; each later written attribute gets this plus one more NewValInterval.
    ''' </summary>
    Private pNewValStart As Integer = 1
    <Browsable(True)>
    <DefaultValue(1)>
    <DisplayName("New Value: Start")>
    <Description("Start value for counter / Startwert für Zähler.")>
    <Category("Function-Details")>
    Public Property NewValStart() As Integer
        Get
            Return pNewValStart
        End Get
        Set(ByVal value As Integer)
            pNewValStart = value
        End Set
    End Property


    ''' <summary>
    ''' Numeric format string passed to Format in writeResult; e.g. '000' turns 7 into '007', and
    ''' '0' gives the plain integer.
    ''' </summary>
    Private pNewValFormat As String = "0"
    <Browsable(True)>
    <DefaultValue("0")>
    <DisplayName("New Value: Format")>
    <Description("Format of number for new value, e.g. '000' means 3 digits with leading zeros." & vbNewLine &
                "Formatierung für Zahlenwert, z.B. '000' steht für (mind.) 3-stellige Anzeige mit führenden Nullen.")>
    <Category("Function-Details")>
    Public Property NewValFormat() As String
        Get
            Return pNewValFormat
        End Get
        Set(ByVal value As String)
            ' Blank input reverts to '0'; non-blank input is stored as entered, without trimming.
            If value.Trim.Length = 0 Then
                pNewValFormat = "0"
            Else
                pNewValFormat = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Step added to the counter after each written attribute; negative values count downward, e.g.
    ''' start 10, interval -2 gives 10, 8, 6.
    ''' </summary>
    Private pNewValInterval As Integer = 1
    <Browsable(True)>
    <DefaultValue(1)>
    <DisplayName("New Value: Interval")>
    <Description("Interval for counter / Intervall für Zähler.")>
    <Category("Function-Details")>
    Public Property NewValInterval() As Integer
        Get
            Return pNewValInterval
        End Get
        Set(ByVal value As Integer)
            ' Zero is rejected because every attribute would receive the same number; the previous
            ' interval stays in place and only a message box is shown.
            If Not value = 0 Then
                pNewValInterval = value
            Else
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für 'New Value: Interval' muss > 0 sein")
                Else
                    MsgBox("Value 'New Value: Interval' has to be <> 0")
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Text placed before the formatted number; writeResult trims the combined string, so leading
    ''' spaces of the prefix are dropped.
    ''' </summary>
    Private pNewValPrefix As String = ""
    <Browsable(True)>
    <DefaultValue("")>
    <DisplayName("New Value: Prefix")>
    <Description("Prefix / String before value / fester Text vor dem Zahlenwert.")>
    <Category("Function-Details")>
    Public Property NewValPrefix() As String
        Get
            Return pNewValPrefix
        End Get
        Set(ByVal value As String)
            pNewValPrefix = value
        End Set
    End Property


    ''' <summary>
    ''' Text placed after the formatted number; trailing spaces are lost to the same trim in
    ''' writeResult.
    ''' </summary>
    Private pNewValSuffix As String = ""
    <Browsable(True)>
    <DefaultValue("")>
    <DisplayName("New Value: Suffix")>
    <Description("Suffix / String after value / fester Text nach dem Zahlenwert.")>
    <Category("Function-Details")>
    Public Property NewValSuffix() As String
        Get
            Return pNewValSuffix
        End Get
        Set(ByVal value As String)
            pNewValSuffix = value
        End Set
    End Property


    ''' <summary>
    ''' When False, writeResult only fills attributes whose text is empty or whitespace. In manual
    ''' selection this flag is not consulted, because that mode always writes.
    ''' </summary>
    Private pNewValOverwriteExistingValue As Boolean = False
    <Browsable(True)>
    <DefaultValue(False)>
    <DisplayName("New Value: Overwrite existing Text")>
    <Description("If the attribute already has a value, then should this value be overwritten or not." & vbNewLine &
                 "Bestimmt, ob Attribute, die bereits ausgefüllt sind, überschrieben werden oder ignoriert werden.")>
    <Category("Function-Details")>
    Public Property NewValOverwriteExiting() As Boolean
        Get
            Return pNewValOverwriteExistingValue
        End Get
        Set(ByVal value As Boolean)
            pNewValOverwriteExistingValue = value
        End Set
    End Property

#End Region


#Region "GLOBAL settings (tab 2"

    'change: inherited from CBoxBase

    <Browsable(True), XmlIgnore()>
    <DisplayName(vbTab & vbTab & "Function Tree-IconImage small")>
    <Description("Icon for function/node in tree")>
    <Category("Global")>
    <Editor(GetType(ImageEditor), GetType(UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageSmall As Image
        Get
            Return pUserDef_FunctionTreeIconImageSmall
        End Get
        Set(value As Image)
            Dim oldImage As Image = Me.pUserDef_FunctionTreeIconImageSmall
            ' Keeps the image locally for the getter and also forwards it to the base class, so
            ' both hold the same image.
            Me.pUserDef_FunctionTreeIconImageSmall = value
            MyBase.UserDef_FunctionTreeIconImageSmall = value
        End Set
    End Property


    ''' <summary>
    ''' Icon fields are filled from embedded resources in the constructor.
    ''' </summary>
    Private pUserDef_FunctionTreeIconImageSmall As Image = Nothing
    Private pUserDef_FunctionTreeIconImageLarge As Image = Nothing
    Public Sub New()
        MyBase.New()
        If (pUserDef_FunctionTreeIconImageSmall Is Nothing) Then
            ' Resource loading is wrapped so that a missing or unreadable image leaves the field
            ' Nothing instead of stopping construction.
            Try
                pUserDef_FunctionTreeIconImageSmall = My.Resources.BlockAttCountVal_16x16
            Catch ex As Exception
            End Try
        End If
        If (pUserDef_FunctionTreeIconImageLarge Is Nothing) Then
            Try
                pUserDef_FunctionTreeIconImageLarge = My.Resources.BlockAttCountVal_32x32
            Catch ex As Exception
            End Try
        End If
    End Sub


    <Browsable(True), XmlIgnore()>
    <DisplayName(vbTab & vbTab & "Function Tree-IconImage large")>
    <Description("Icon for function/node in tree (preview in popup)")>
    <Category("Global")>
    <Editor(GetType(ImageEditor), GetType(UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageLarge As Image
        Get
            Return pUserDef_FunctionTreeIconImageLarge
        End Get
        Set(value As Image)
            Dim oldImage As Image = Me.pUserDef_FunctionTreeIconImageLarge
            Me.pUserDef_FunctionTreeIconImageLarge = value
            ' Same pattern as the small icon: stored locally and forwarded to the base class.
            MyBase.UserDef_FunctionTreeIconImageLarge = value
        End Set
    End Property

#End Region

#Region "Mandatory Items in derived Classes"

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Here and throughout, a short language code starting with 'DE' (any case) selects
            ' German text, and every other code selects English.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute mit einem Zählerwert befüllen"
            Else
                Return "Fill attribute with a counting value"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The description starts with the group name and a line break, then the
                ' language-specific sentence.
                Return Me.AcScriptItemGroupName & ": " & vbNewLine &
                       "Attribut mit einem Zählerwert befüllen, jedes Attribut (lt. Filter) wird mit dem nächsthöheren Wert eines Zählers befüllt."
            Else
                Return Me.AcScriptItemGroupName & ": " & vbNewLine &
                       "Each attribute (matching the filter settings) gets a new counting value."
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group name comes from a per-language table indexed by the integer language code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCKATT(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            ' The function is always offered; no precondition is checked here.
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute mit einem Zählerwert befüllen"
            Else
                Return "Fill attribute with a counting value"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        ' Builds multi-paragraph help text by appending lines with vbNewLine; the bare vbNewLine
        ' appends produce blank lines between paragraphs.
        Dim tmpOutput As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            tmpOutput = "Diese Funktion befüllt Attribute (entsprechend der eingestellten Filterkriterien) mit einem Zählerwert (z.B. um ID-Werte zu vergeben)"
            tmpOutput &= vbNewLine
            tmpOutput &= vbNewLine & "Gefiltert wird nach Layername und Blockname. Diese Filter können einfache Namen sein, bei Mehrfachangaben sollten diese durch ';' getrennt sein (bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden."
            tmpOutput &= vbNewLine & "Wird das Attribut lt. Namensangabe darin gefunden, wird der aktuelle Zählerwert um 1 erhöht und diesem Attribut zugewiesen."
            tmpOutput &= vbNewLine & "Es kann eingestellt werden, ob alle Attributsvorkommen befüllt werden oder nur die Attribute ausgefüllt werden, die aktuell leer sind."
            tmpOutput &= vbNewLine
            tmpOutput &= vbNewLine & "Wird Option 'manuell wählen' aktiviert, dann kann man durch einzeln selektieren die Reihenfolge bestimmen."
        Else
            tmpOutput = "This function fills attributes with a counting value (e.g. to set ID-values)"
            tmpOutput &= vbNewLine
            tmpOutput &= vbNewLine & "Objects can be filtered by Layernames as well as Blocknames. This filter can have single names as well as multiple names separated by ';' and can also contain wild-char ';' and '?'."
            tmpOutput &= vbNewLine & "If an attribut with the defined name exists in that block the counter gets incremented and the  value is filled into the attribute."
            tmpOutput &= vbNewLine & "It can be configured, if all attributes get new values or only attributes which are currently empty."
            tmpOutput &= vbNewLine
            tmpOutput &= vbNewLine & "If 'select manually' is activated, the selection can be done entity by entity to decide the order of counting."
        End If
        Return tmpOutput
    End Function

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean

        Dim bRet As Boolean = False
        Try

            ' Nothing is loaded here, so the result is True.
            bRet = True
        Catch ex As Exception
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Runs the function on the given document. It returns False when validation fails or an error
    ''' escapes the loop; errors caught inside the loop are reported and end it without changing the
    ''' returned value.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim bReturn As Boolean = True

        Dim AcadEditor As Editor = Nothing
        Dim AcadDocLock As DocumentLock = Nothing
        Dim currentTransaction As Transaction = Nothing
        Try
            'get some environment settings
            AcadEditor = AcadDoc.Editor
            ' The lock is held for the whole run so the database can be modified from outside a
            ' command context; the outer Finally releases it.
            AcadDocLock = AcadDoc.LockDocument

            '----------------------
            'check the input data
            '----------------------
            If String.IsNullOrEmpty(pBlkNameFilter.Trim()) Then
                'no name filter
                bReturn = False
                ' Each missing setting adds a message and leaves through Exit Try, so the Finally
                ' blocks still release the lock.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Kein 'BlockName-Filter' angegeben, Funktion abgebrochen!")
                Else
                    TORTERIOMessaging.MessageAdd2("'BlockName-Filter' not defined, function cancelled!")
                End If
                Exit Try

            ElseIf String.IsNullOrEmpty(pLayerNameFilter.Trim()) Then
                'no layer filter
                bReturn = False
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Kein 'Layername-Filter' angegeben, Funktion abgebrochen!")
                Else
                    TORTERIOMessaging.MessageAdd2("'LayerName-Filter' not defined, function cancelled!")
                End If
                Exit Try

            ElseIf String.IsNullOrEmpty(pAttTag.Trim()) Then
                'no attribute name
                bReturn = False
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Kein 'Attributename' angegeben, Funktion abgebrochen!")
                Else
                    TORTERIOMessaging.MessageAdd2("'Attributename' not defined, function cancelled!")
                End If
                Exit Try
            End If


            'check layer filters for blank entry
            If String.IsNullOrWhiteSpace(pLayerNameFilter) Then
                pLayerNameFilter = "*"
            End If
            'make array of layer names
            Dim cmd_LayerFilters() As String = pLayerNameFilter.Replace(",", ";").Split(CChar(";"))

            'check block filters for blank entry
            If String.IsNullOrWhiteSpace(pBlkNameFilter) Then
                pBlkNameFilter = "*"
            End If
            'make array of block filter names
            Dim cmd_BlkFilters() As String = pBlkNameFilter.Replace(",", ";").Split(CChar(";"))

            'string variables for query for objects in autocad
            Dim filterGeomName As String = "AcDbBlockReference"

            'init the new Value counter
            Dim NewValCurrent As Integer = NewValStart
            Dim NewValCounter As Integer = 0

            ' In manual mode each pass handles one picked block in its own transaction, and the
            ' loop ends when a pick returns Nothing. In filter mode the loop runs exactly once.
            ' NewValCurrent lives outside the loop, so numbering continues across passes.
            Dim continueLoop As Boolean = True
            While continueLoop = True

                ' A fresh transaction per pass means each committed block keeps its number even if
                ' a later pass fails.
                Try
                    'start the transaction
                    '---------------------------------
                    currentTransaction = AcadDoc.Database.TransactionManager.StartTransaction()

                    'get objects
                    Dim colObjID As ObjectIdCollection = Nothing

                    If pSelectManually Then
                        Dim bFilterOK As Boolean = False
                        ' Re-prompts until a pick passes both filters or the pick returns Nothing,
                        ' which also ends the outer loop.
                        While Not bFilterOK AndAlso continueLoop

                            'select single block reference
                            Dim DBItem As DBObject = TORTERIOAcTools.selectSingle_byGeomName(currentTransaction, AcadDoc, "", filterGeomName)
                            If DBItem IsNot Nothing Then
                                'got an object > check filter settings
                                If TypeOf (DBItem) Is BlockReference Then
                                    'remember the BlockRef
                                    Dim tmpBRef As BlockReference = DBItem

                                    'filter: layername,
                                    If CBoxToolsCAD.isStringPartOfList(tmpBRef.Layer, cmd_LayerFilters) Then
                                        ' The block name is fetched only for references on a
                                        ' matching layer, and is then checked against the split
                                        ' block filters.
                                        Dim tmpBlkName As String = TORTERIOAcTools.getBlockName(currentTransaction, tmpBRef, True)
                                        If CBoxToolsCAD.isStringPartOfList(tmpBlkName, cmd_BlkFilters) Then
                                            'name filter block
                                            bFilterOK = True

                                            'build collection with this object
                                            colObjID = New ObjectIdCollection()
                                            ' A one-element collection lets the manual and filter
                                            ' paths share the write loop below.
                                            colObjID.Add(tmpBRef.ObjectId)
                                        End If
                                    End If
                                End If

                                ' A rejected pick shows a message and loops back to another
                                ' prompt; the rejected object is not changed.
                                If Not bFilterOK Then
                                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        TORTERIOAcConn.AcSendMessage("Kein gültere Objekttyp (basierend auf Blockname/Layername-Filter)", True, False, True)
                                    Else
                                        TORTERIOAcConn.AcSendMessage("Not a valid entity type (based on blockname/layername-filter)", True, False, True)
                                    End If

                                End If
                            Else
                                continueLoop = False
                            End If
                        End While

                    Else
                        ' Filter mode passes the unsplit filter strings to the helper and
                        ' processes the whole result in one pass.
                        colObjID = TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadEditor, currentTransaction, pBlkNameFilter, pLayerNameFilter)
                        continueLoop = False
                    End If


                    ' Commit happens only when there were objects; otherwise the transaction is
                    ' disposed uncommitted in Finally, which discards it.
                    If colObjID IsNot Nothing AndAlso colObjID.Count > 0 Then

                        'change object props
                        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                        For Each currObjID As ObjectId In colObjID

                            ' The counter advances only for written attributes, e.g. start 1,
                            ' interval 1, overwrite off: blocks holding '', 'X', '' receive 1,
                            ' keep 'X', and receive 2.
                            If writeResult(currentTransaction, currObjID, NewValCurrent) Then
                                'increase the value
                                NewValCurrent += pNewValInterval
                                NewValCounter += 1
                            End If

                        Next 'currObjID

                        'commit the transaction
                        currentTransaction.Commit()
                    End If

                Catch ex As Exception
                    ' An error in a pass is reported and ends the loop. That pass's uncommitted
                    ' transaction is discarded on disposal, so its blocks keep their old text,
                    ' while earlier committed passes stay written.
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Fehler beim Befüllen der Attribute mit Zählerwerten.", ex)
                    Else
                        TORTERIOMessaging.MessageAdd2("Error assigning counter-values to attributes.", ex)
                    End If
                    continueLoop = False
                Finally
                    ' Disposing and clearing here lets the next pass start a new transaction and
                    ' keeps the outer Finally from disposing it a second time.
                    If currentTransaction IsNot Nothing Then
                        currentTransaction.Dispose()
                        currentTransaction = Nothing
                    End If
                End Try
            End While

        Catch ex As Exception
            ' Errors outside the per-pass handler, such as failing to lock the document, are
            ' reported here and set the result to False.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler beim Befüllen der Attribute mit Zählerwerten.", ex)
            Else
                TORTERIOMessaging.MessageAdd2("Error assigning counter-values to attributes.", ex)
            End If
            bReturn = False
        Finally
            If currentTransaction IsNot Nothing Then
                currentTransaction.Dispose()
                currentTransaction = Nothing
            End If
            ' The lock is released last, after any open transaction has been disposed.
            If AcadDocLock IsNot Nothing Then
                AcadDocLock.Dispose()
                AcadDocLock = Nothing
            End If
        End Try

        Return bReturn
    End Function

#End Region


    ''' <summary>
    ''' Writes the formatted counter into one block reference and returns True only if an attribute
    ''' text was actually set. Any error is reported and yields False, so the caller does not
    ''' advance the counter and moves on to the next object.
    ''' </summary>
    Private Function writeResult(ByRef TrAct As Transaction, ByVal ObjID As ObjectId, ByVal ValCurrent As Integer) As Boolean
        Dim bReturn As Boolean = False

        Try
            'get the db object
            Dim objToModify As BlockReference = TryCast(TrAct.GetObject(ObjID, OpenMode.ForRead), BlockReference)

            'check if we got an entity
            If objToModify IsNot Nothing Then

                'get alle attributes in this blockref
                If objToModify.AttributeCollection IsNot Nothing AndAlso objToModify.AttributeCollection.Count > 0 Then
                    ' Attributes are opened read-only first, and only the one receiving a new
                    ' value is reopened for write.
                    For Each objAttRefId As ObjectId In objToModify.AttributeCollection
                        ' Invalid or erased attribute ids are skipped.
                        If objAttRefId.IsValid AndAlso Not objAttRefId.IsErased Then
                            'get DBObject
                            Dim objAttRef As AttributeReference = TryCast(TrAct.GetObject(objAttRefId, OpenMode.ForRead), AttributeReference)

                            'check the TAG
                            If objAttRef.Tag.ToUpper = pAttTag.ToUpper Then
                                'got the correct attribute
                                If objAttRef.TextString.Trim.Length = 0 OrElse NewValOverwriteExiting OrElse pSelectManually Then
                                    'set new text
                                    objAttRef = TryCast(TrAct.GetObject(objAttRefId, OpenMode.ForWrite), AttributeReference)
                                    ' Builds the text from prefix, formatted number and suffix,
                                    ' then trims both ends; e.g. prefix 'P-', format '000', value
                                    ' 7, suffix ' ' gives 'P-007'.
                                    objAttRef.TextString = Trim(pNewValPrefix & Format(ValCurrent, pNewValFormat) & pNewValSuffix)
                                    bReturn = True
                                End If
                                ' Only the first attribute with a matching tag is considered,
                                ' whether or not it was written; later attributes with the same
                                ' tag keep their text.
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler beim Befüllen der Attribute mit Zählerwerten.", ex)
            Else
                TORTERIOMessaging.MessageAdd2("Error assigning counter-values to attributes.", ex)
            End If
            bReturn = False
        End Try

        Return bReturn
    End Function


End Class

' Applies per-viewport layer overrides in the active AutoCAD viewport, setting a viewport color
' override on chosen layers and/or freezing them in that viewport. executeFunction first requires
' at least one override flag, then locks the document, opens one transaction and gathers target
' layers into a dictionary keyed by layer name. The layers come from a filtered selection, from
' repeated nested picks, or from matching the whole layer table against the filter. Each gathered
' layer is then overridden, the transaction is committed, and the Finally block disposes the
' transaction, then the lock, and regenerates. The property-grid properties write the private
' fields that executeFunction reads, with the color kept as a string for serialization.
Option Strict Off
Option Explicit On

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
Imports System.Xml.Serialization
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxTypeConverters
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxConstants
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging


''' <summary>
''' Serializable function object whose settings are the private fields below; the grid-facing
''' properties and the string-backed color let those settings be stored and restored.
''' </summary>
<Serializable()> _
Public Class AcScriptObjects_CADDIV_LayerViewportOverride
    Inherits CBoxBase

#Region "Public variables"

#Region "CBox_Function - Properties"

    ''' <summary>
    ''' Any language code starting with "DE", case-insensitive through ToUpper, yields the German
    ''' text; every other code falls back to English, a pattern repeated for every user message in
    ''' this class.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Layer Ansichtsfenstereigenschaften überschreiben"
            Else
                Return "Layer Viewport Overrides"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Prepends the group name and a line break, so the description reads as group, then function
    ''' name on the next line.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return AcScriptItemGroupName & ": " & vbCrLf & "Layer Ansichtsfenstereigenschaften überschreiben"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Layer Viewport Overrides"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Group name is looked up by the integer language code rather than by the short code used
    ''' elsewhere.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
        End Get
    End Property

    ''' <summary>
    ''' Reported as enabled unconditionally; no setting switches this function off.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Display name carries the same text as AcScriptItemName in both languages.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Layer Ansichtsfenstereigenschaften überschreiben"
            Else
                Return "Layer Viewport Overrides"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the help text line by line; the lone vbCrLf after the first sentence combines with
    ''' the next line's leading vbCrLf to leave one blank line.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strTemp As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            strTemp = "Diese Funktion überschreibt Layereigenschaften Ansichtsfensterbezogen."
            strTemp = strTemp & vbCrLf
            strTemp = strTemp & vbCrLf & "Der Anwender wird gefragt nach Selektion von Elementen im Ansichtsfenster."
            strTemp = strTemp & vbCrLf & "So diese gewählten Elemente dem Layerfilter entsprechen, werden diesen Layern die Überschreibungen zugewiesen."
        Else
            strTemp = "This function overrides viewport layer properties (VPColor, ...)."
            strTemp = strTemp & vbCrLf
            strTemp = strTemp & vbCrLf & "The user Is requested to select entities within a viewport."
            strTemp = strTemp & vbCrLf & "As long as the selected objects match the layerfilter these layers are modified and the VP-properties are overridden."
        End If
        Return strTemp
    End Function

#End Region

#Region "Function Init section"

    ''' <summary>
    ''' Initialization of Assembly. Avoid AutoCAD Core Operation. 
    ''' </summary>
    ''' <param name="Path">Path containing the file</param>
    ''' <returns>Success status</returns>
    ''' <remarks></remarks>
    Public Overrides Function initAssembly(Path As String) As Boolean

        ' Nothing inside the Try can throw, so this returns True for any Path.
        Dim success As Boolean = False
        Try
            success = True
        Catch ex As Exception
        End Try

        Return success
    End Function

#End Region

#Region "Function section"

    ''' <summary>
    ''' Execution of general function
    ''' </summary>
    ''' <param name="AcadDoc">AutoCAD Document</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean

        ' success gates each later stage; once a stage sets it False, the remaining stages are
        ' skipped and the final value is returned.
        Dim success As Boolean = True

        ' At least one override flag must be on, otherwise the run would lock, prompt and commit
        ' while changing nothing, so it stops here with a message.
        If success = True Then
            'check function critical variables set
            If pEntColorOverride = False AndAlso
                pEntLinetypeOverride = False AndAlso
                pEntLineweightOverride = False AndAlso
                pVPFreezeOverride = False Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine der Überschreibungen ist aktiviert, Funktion abgebrochen.", True, False, True)
                Else
                    TORTERIOAcConn.AcSendMessage(vbCrLf & "None of the overrides are activated, function cancelled.", True, False, True)
                End If
                success = False
            End If
        End If

        ' Lock and transaction are declared outside the Try so the Finally block can dispose
        ' whichever of them was actually created.
        If success = True Then
            Dim acLockDoc As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim acTransx As Transaction = Nothing
            Try
                'prepare layerfilter
                Dim LayerNamesFilter As String = pLayerNameFilter.Replace(";", ",")
                If pLayerNameFilterInvert = True Then LayerNamesFilter = "~" & LayerNamesFilter.Replace(",", ",~")
                'prepare process
                acLockDoc = AcadDoc.LockDocument()
                acTransx = AcadDoc.Database.TransactionManager.StartTransaction()
                'AC active viewport objectid
                Dim AcVPId As ObjectId = AcadDoc.Editor.ActiveViewportId
                'get layers
                Dim listOfLayers As New Dictionary(Of String, ObjectId)
                ' Three ways to find layers: a filtered selection set, a loop of nested picks, or
                ' no picking at all with the filter run against the layer table.
                If pManualSelection = True Then
                    'get layers using a selection
                    If String.IsNullOrEmpty(LayerNamesFilter) Then LayerNamesFilter = "*"
                    'define message
                    Dim strMsg = "Select objects to override their VP-properties: "
                    ' The single-line If/Else simply replaces the English default with German text
                    ' when needed.
                    If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then strMsg = "Objekte wählen um die Layer VP-Eigenschaften zu überschreiben: " Else strMsg = "Select objects to override their VP-properties: "
                    ' Focus moves to the drawing before prompting so the user can pick
                    ' immediately.
                    TORTERIOAcConn.AcSetFocus()
                    If pManualSelectionSubObject = False Then
                        ' Selects objects of any type whose layer passes LayerNamesFilter; a null
                        ' or empty result is handled below as "nothing selected".
                        Dim objSelSet As SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "*", LayerNamesFilter, True, True, strMsg)
                        'valid selection of objects
                        If objSelSet IsNot Nothing AndAlso objSelSet.GetObjectIds.Length > 0 Then
                            'check for current space being a viewport
                            If AcVPId.IsValid = True AndAlso AcVPId.ObjectClass.DxfName = "VIEWPORT" Then
                                'add layers relevant for object
                                For Each objID As ObjectId In objSelSet.GetObjectIds
                                    ' Invalid or erased ids are skipped, so GetObject is only
                                    ' called on live objects.
                                    If objID.IsValid = True AndAlso objID.IsErased = False Then
                                        Dim ent As Entity = acTransx.GetObject(objID, OpenMode.ForRead)
                                        ' Keyed by layer name, so picking many objects on one
                                        ' layer yields one entry. The first layer id seen for
                                        ' a name is kept.
                                        ' The "~" parts of an inverted filter each let the others' layers through, so every part is left out here.
                                        If listOfLayers.ContainsKey(ent.Layer) = False AndAlso Not (pLayerNameFilterInvert AndAlso CBoxToolsCAD.isStringPartOfList(ent.Layer, pLayerNameFilter.Split(";"c, ","c))) Then listOfLayers.Add(ent.Layer, ent.LayerId)
                                    End If
                                Next
                            Else
                                ' The selection is made first and the viewport check follows, so
                                ' picking outside a viewport discards the picks and sets success
                                ' False.
                                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                                    TORTERIOAcConn.AcSendMessage(vbCrLf & "Auswahl nicht in einem Ansichtsfenster durchgeführt.", True, False, True)
                                Else
                                    TORTERIOAcConn.AcSendMessage(vbCrLf & "No viewport active while objects are selected.", True, False, True)
                                End If
                                success = False
                            End If
                        Else
                            ' Cancelled or empty selection ends the run here; the transaction
                            ' still reaches Commit with nothing changed.
                            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                                TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine Objekte gewählt, Funktion abgebrochen.", True, False, True)
                            Else
                                TORTERIOAcConn.AcSendMessage(vbCrLf & "No objects selected, function cancelled.", True, False, True)
                            End If
                            success = False
                        End If
                    Else
                        'special processing for subobjects (mainly used if block objects should be processed instead of the blocks layer)
                        'define message
                        Dim strMsgSub = "Select sub-objects to override their VP-properties: "
                        ' Same single-line language switch as for the flat selection prompt.
                        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then strMsgSub = "Sub-Objekte wählen um die Layer VP-Eigenschaften zu überschreiben: " Else strMsgSub = "Select sub-objects to override their VP-properties: "
                        'define prompt mask
                        Dim prOptSelectionSub = New PromptNestedEntityOptions(strMsgSub)
                        ' AllowNone lets the user press Enter to finish; that returns a non-OK
                        ' status, which ends the loop through the Else branch.
                        prOptSelectionSub.AllowNone = True
                        'prompt for selections until complete
                        Do
                            ' GetNestedEntity returns the innermost entity under the cursor, so
                            ' picking an attribute or an object inside a block yields that object
                            ' and its own layer rather than the block reference's.
                            Dim prSelectionSub As PromptNestedEntityResult = AcadDoc.Editor.GetNestedEntity(prOptSelectionSub)
                            ' The viewport check runs per pick, so layers gathered by earlier
                            ' picks are kept in the dictionary even when a later pick fails it.
                            If prSelectionSub.Status = PromptStatus.OK AndAlso prSelectionSub.ObjectId.IsValid = True Then
                                'check for current space being a viewport
                                If AcVPId.IsValid = True AndAlso AcVPId.ObjectClass.DxfName = "VIEWPORT" Then
                                    ' TryCast gives Nothing for a non-Entity object instead of
                                    ' throwing; that case ends the loop.
                                    Dim selectedEnt As Entity = TryCast(acTransx.GetObject(prSelectionSub.ObjectId, OpenMode.ForRead), Entity)
                                    If selectedEnt IsNot Nothing Then
                                        'add layers relevant for object
                                        If listOfLayers.ContainsKey(selectedEnt.Layer) = False Then listOfLayers.Add(selectedEnt.Layer, selectedEnt.LayerId)
                                    Else
                                        'no more entities selectable
                                        Exit Do
                                    End If
                                Else
                                    ' A pick outside a viewport sets success False, which also
                                    ' skips the override stage for layers already gathered.
                                    If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                                        TORTERIOAcConn.AcSendMessage(vbCrLf & "Auswahl nicht in einem Ansichtsfenster durchgeführt.", True, False, True)
                                    Else
                                        TORTERIOAcConn.AcSendMessage(vbCrLf & "No viewport active while objects are selected.", True, False, True)
                                    End If
                                    success = False
                                    ' Stops prompting as soon as the active space is not a
                                    ' viewport.
                                    Exit Do
                                End If
                            Else
                                'processing stopped
                                Exit Do
                            End If
                        Loop
                    End If
                Else
                    'get layers using layerfilter without selection
                    'check for current space being a viewport
                    If AcVPId.IsValid = True AndAlso AcVPId.ObjectClass.DxfName = "VIEWPORT" Then

                        'access layertable to gather existing layers
                        Dim listOfLayerFilters() As String = pLayerNameFilter.ToUpper.Replace(";", ",").Split(",")
                        'define layercheck
                        Dim acLyrTbl As LayerTable = acTransx.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForRead)
                        ' Filter parts are upper-cased and split on ";" or ",", and layer names
                        ' are upper-cased too, so matching ignores case; "a*;Wall" gives parts
                        ' "A*" and "WALL".
                        For Each acObjIdLayer As ObjectId In acLyrTbl
                            ' Invalid or erased layer table entries are ignored.
                            If acObjIdLayer.IsValid = True AndAlso acObjIdLayer.IsErased = False Then
                                ' Layers are opened for read only; write access is requested
                                ' later, just for the layers that are kept.
                                Dim acLyrTblRec As LayerTableRecord = acTransx.GetObject(acObjIdLayer, OpenMode.ForRead)
                                'get details of the layer
                                If acLyrTblRec IsNot Nothing Then
                                    'get layername
                                    Dim strLayerName = acLyrTblRec.Name.ToUpper
                                    'check name of current layer if matches the layerfilter defined
                                    Dim layerValid As Boolean = False
                                    ' The first matching part ends the scan; a layer is kept when
                                    ' it matched and the filter is not inverted, or when it
                                    ' matched nothing and the filter is inverted.
                                    For Each strLayFiltPart In listOfLayerFilters
                                        ' Parts with "?" or "*" use VB Like, so "WALL?" matches
                                        ' "WALL1" but not "WALL12"; parts without them must equal
                                        ' the name exactly.
                                        If strLayFiltPart.Contains("?") OrElse strLayFiltPart.Contains("*") Then
                                            'wildchar
                                            If strLayerName Like strLayFiltPart Then layerValid = True
                                        Else
                                            'compare
                                            If strLayerName = strLayFiltPart Then layerValid = True
                                        End If
                                        'if layer valid condition reached skip rest of filter
                                        If layerValid = True Then Exit For
                                    Next
                                    'check final status for standard or inverted case
                                    If layerValid = True AndAlso pLayerNameFilterInvert = False Then
                                        'standard case
                                        listOfLayers.Add(acLyrTblRec.Name, acLyrTblRec.ObjectId)
                                    ElseIf layerValid = False AndAlso pLayerNameFilterInvert = True Then
                                        'inverted case
                                        listOfLayers.Add(acLyrTblRec.Name, acLyrTblRec.ObjectId)
                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' Without an active viewport no layers are gathered, and the run ends with
                        ' success False.
                        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                            TORTERIOAcConn.AcSendMessage(vbCrLf & "Aktueller Bereich ist kein Ansichtsfenster.", True, False, True)
                        Else
                            TORTERIOAcConn.AcSendMessage(vbCrLf & "No viewport active.", True, False, True)
                        End If
                        success = False
                    End If
                End If

                'if nothing selected (due to cancel) -> leave
                If success = True AndAlso listOfLayers.Count > 0 Then
                    'get viewport object
                    Dim acVpx As Autodesk.AutoCAD.DatabaseServices.Viewport = acTransx.GetObject(AcVPId, OpenMode.ForRead)
                    ' Reached only when success is True and at least one layer was gathered; an
                    ' empty dictionary, such as after cancelled picks, commits an unchanged
                    ' drawing.
                    For Each layOId In listOfLayers.Values
                        'override layer properties within the VP
                        Dim layTblRec = acTransx.GetObject(layOId, OpenMode.ForWrite)
                        ' Returns the layer's override settings for this one viewport; the layer
                        ' record is opened for write because setting these properties changes it.
                        Dim layerOverride As LayerViewportProperties = CType(layTblRec, LayerTableRecord).GetViewportOverrides(AcVPId)
                        'color override
                        If pEntColorOverride = True Then
                            ' A ByLayer color sets no explicit override, so the layer keeps its
                            ' current viewport color.
                            If EntColor.IsByLayer = True Then
                            Else
                                ' The color is rebuilt from pEntColorStr through the EntColor
                                ' getter on every layer in the loop.
                                layerOverride.Color = EntColor
                            End If
                        End If
                        'linetype override
                        If pEntLinetypeOverride = True Then
                        End If
                        'lineweight override
                        If pEntLineweightOverride = True Then
                        End If
                        'vpfreeze
                        If pVPFreezeOverride = True Then
                            ' Each layer is frozen on its own in a one-element collection;
                            ' FreezeLayersInViewport takes an enumerator, hence GetEnumerator.
                            Dim lay2Freeze As New ObjectIdCollection(New ObjectId() {layOId})
                            ' The viewport is opened for read above and upgraded only on the first
                            ' freeze; later layers find it already write-enabled.
                            If acVpx.IsWriteEnabled = False Then acVpx.UpgradeOpen()
                            acVpx.FreezeLayersInViewport(lay2Freeze.GetEnumerator)
                        End If
                    Next

                End If

                'commit transaction
                acTransx.Commit()
            Catch ex As Exception
                ' Any exception reports through MessageAdd2 and sets success False; Commit is
                ' skipped, so disposing the transaction in Finally discards its changes.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler bei AF-Layerüberschreibungen zusweisen", ex, MsgTypes.All, False, Nothing)
                Else
                    MessageAdd2("Error overriding layer VP-properties).", ex, MsgTypes.All, False, Nothing)
                End If
                success = False
            Finally
                ' The transaction is disposed before the document lock is released.
                If acTransx IsNot Nothing Then
                    acTransx.Dispose()
                    acTransx = Nothing
                End If
                ' The lock is released last, after any uncommitted changes have been discarded
                ' with the transaction.
                If acLockDoc IsNot Nothing Then
                    acLockDoc.Dispose()
                    acLockDoc = Nothing
                End If
                'final regeneration 
                AcadDoc.Editor.Regen()
            End Try
        End If

        ' True only when the guard passed, layer gathering did not fail, and no exception
        ' occurred; an empty selection still returns False.
        Return success

    End Function
#End Region

#End Region

#Region "Private variables and properties"

    ''' <summary>
    ''' Defaults: filter "*", not inverted, color override on, other overrides off, manual flat
    ''' selection on.
    ''' </summary>
    Private pLayerNameFilter As String = "*"
    Private pLayerNameFilterInvert As Boolean = False
    ''' <summary>
    ''' The color is held as a string so it serializes; EntColor converts to and from it on each
    ''' access.
    ''' </summary>
    Private pEntColorStr As String = "7"
    Private pEntLineWeight As LineWeight = LineWeight.ByLayer
    Private pEntLineTypeName As String = "byLayer"
    Private pEntColorOverride As Boolean = True
    Private pEntLineweightOverride As Boolean = False
    Private pEntLinetypeOverride As Boolean = False
    Private pVPFreezeOverride As Boolean = False
    Private pManualSelection As Boolean = True
    Private pManualSelectionSubObject As Boolean = False

    ''' <summary>
    ''' Grid property for the layer filter; both ";" and "," separate parts when the filter is
    ''' applied.
    ''' </summary>
    <Browsable(True)>
    <Category("Function-Details")>
    <DisplayName("Layerfilter")>
    <Description("Layernames that could be handled (wildchar '?' and '*' allowed, multiple layernames can be defined-separated by semicolon ';'." & vbCrLf &
                 "Layernamenfilter, Wildchar '?' sowie '*' zulässig, Mehrfachangaben durch ';' getrennt.")>
    Public Property LayerName As String
        Get
            Return pLayerNameFilter
        End Get
        Set(value As String)
            ' Input is trimmed, and an all-blank value becomes "*", so the grid cannot leave an
            ' empty filter.
            If value.Trim.Length = 0 Then pLayerNameFilter = "*" Else pLayerNameFilter = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Inversion turns the filter into "all layers except the matches" in both the selection-set
    ''' and layer-table paths.
    ''' </summary>
    <Browsable(True)>
    <Category("Function-Details")>
    <DisplayName("Layerfilter Invert")>
    <Description("If Layerfilter should be inverted like 'all but ...' / Ob Layerfilter invertiert werden soll, ähnliche 'alle außer ...'.")>
    <DefaultValue(GetType(Boolean), "False")>
    Public Property LayerNameFilterInvert As Boolean
        Get
            Return pLayerNameFilterInvert
        End Get
        Set(value As Boolean)
            pLayerNameFilterInvert = value
        End Set
    End Property

    ''' <summary>
    ''' Grid-facing color; XmlIgnore keeps it out of XML output, and EntColorStr carries the value
    ''' instead.
    ''' </summary>
    <Browsable(True)>
    <Category("Function-Details")>
    <DisplayName("Ent-Color")>
    <Editor(GetType(AcColorConverter),
        GetType(UITypeEditor))>
    <Description("Color of the entity.")>
    <XmlIgnore()>
    Public Property EntColor As Autodesk.AutoCAD.Colors.Color
        Get
            ' Builds a new Color from the stored string on each read.
            Return ColorStrToColor(pEntColorStr)
        End Get
        Set(value As Autodesk.AutoCAD.Colors.Color)
            ' Stores only the string form, so the Color instance passed in is not kept.
            pEntColorStr = ColorToColorStr(value)
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid; this string is the persisted form of EntColor.
    ''' </summary>
    <Browsable(False)>
    Public Property EntColorStr As String
        Get
            Return pEntColorStr
        End Get
        Set(value As String)
            pEntColorStr = value
        End Set
    End Property


    ''' <summary>
    ''' Read by the guard in executeFunction and by the color step of the override loop.
    ''' </summary>
    <Browsable(True)>
    <Category("Function-Details")>
    <DisplayName("Ent-Color override")>
    <DefaultValue(GetType(Boolean), "True")>
    <Description("If VP-Color should be overridden / Ob die AF-Farbe überschrieben werden soll.")>
    Public Property EntColorOverride As Boolean
        Get
            Return pEntColorOverride
        End Get
        Set(value As Boolean)
            pEntColorOverride = value
        End Set
    End Property


    ''' <summary>
    ''' Shown read-only in the grid; the override loop does not use this value.
    ''' </summary>
    <Browsable(True)>
    <Category("Function-Details")>
    <DisplayName("Ent-Linetype")>
    <Editor(GetType(AcLineTypeConverter),
        GetType(UITypeEditor))>
    <Description("Not supported yet ...... Name of the linetype to be used for the Entity, if the linetype does not exist in the drawing it will be created with 'byLayer'.")>
    <[ReadOnly](True)>
    <DefaultValue("byLayer")>
    Public Property EntLinetypeName As String
        Get
            Return pEntLineTypeName
        End Get
        Set(value As String)
            ' Characters that the setter rejects in a linetype name; each one is checked
            ' individually by IndexOfAny.
            Dim invalidChars As String = "\/|:;""'=*?<>"
            ' A blank value is stored as an empty string rather than being replaced with a
            ' default.
            If value.Trim.Length = 0 Then
                pEntLineTypeName = value.Trim
            ElseIf value.Trim.IndexOfAny(invalidChars) >= 0 Then
                ' A name containing any listed character, such as "Dash:1", shows a message box
                ' and keeps the previous name.
                MsgBox("Linetype-Name contains invalid characters (not allowed: '" & invalidChars & "')." & vbCrLf &
                       "Linientyp-Name enthält ungültige Zeichen.")
            Else
                pEntLineTypeName = value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only in the grid; the flag still counts in the guard that requires at least one
    ''' override.
    ''' </summary>
    <Browsable(True)>
    <Category("Function-Details")>
    <DisplayName("Ent-Linetype override")>
    <Description("Not supported yet ...... If VP-Linetype should be overridden / Ob die AF-Linientyp überschrieben werden soll.")>
    <DefaultValue(GetType(Boolean), "True")>
    <[ReadOnly](True)>
    Public Property EntLinetypeOverride As Boolean
        Get
            Return pEntLinetypeOverride
        End Get
        Set(value As Boolean)
            pEntLinetypeOverride = value
        End Set
    End Property

    ''' <summary>
    ''' Stored and shown through a lineweight converter but read-only in the grid; the override loop
    ''' does not read it.
    ''' </summary>
    <Browsable(True)>
    <Category("Function-Details")>
    <DisplayName("Ent-Lineweight")>
    <Description("Not supported yet ...... Entity-Lineweight to be used.")>
    <TypeConverter(GetType(AcLineweightConverter))>
    <[ReadOnly](True)>
    Public Property EntLineweight As LineWeight
        Get
            Return pEntLineWeight
        End Get
        Set(value As LineWeight)
            pEntLineWeight = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only in the grid; like the linetype flag, it counts in the guard that requires at least
    ''' one override.
    ''' </summary>
    <Browsable(True)>
    <Category("Function-Details")>
    <DisplayName("Ent-Lineweight override")>
    <Description("Not supported yet ...... If VP-Lineweight should be overridden / Ob die AF-Linienstärke überschrieben werden soll.")>
    <DefaultValue(GetType(Boolean), "True")>
    <[ReadOnly](True)>
    Public Property EntLineweightOverride As Boolean
        Get
            Return pEntLineweightOverride
        End Get
        Set(value As Boolean)
            pEntLineweightOverride = value
        End Set
    End Property


    ''' <summary>
    ''' When on, every gathered layer is frozen in the active viewport, independent of the color
    ''' override.
    ''' </summary>
    <Browsable(True)>
    <Category("Function-Details")>
    <DisplayName("Layer VPFreeze")>
    <Description("If VP-Freeze should be activated / Ob die AF-Frieren aktiviert werden soll.")>
    <DefaultValue(GetType(Boolean), "False")>
    Public Property VPFreezeOverride As Boolean
        Get
            Return pVPFreezeOverride
        End Get
        Set(value As Boolean)
            pVPFreezeOverride = value
        End Set
    End Property

    ''' <summary>
    ''' When off, no picking happens and the layer table is matched against the filter instead.
    ''' </summary>
    <Browsable(True)>
    <Category("Function-Details")>
    <DisplayName("Selection manual")>
    <Description("Manual selection of Entities to get Layernames, otherwise all objects are used / Manuelle Selektion für die Auswertung von Layernamen, anderenfalls werden alle gewählt.")>
    <DefaultValue(GetType(Boolean), "True")>
    Public Property ManualSelection As Boolean
        Get
            Return pManualSelection
        End Get
        Set(value As Boolean)
            pManualSelection = value
        End Set
    End Property

    ''' <summary>
    ''' Only consulted when ManualSelection is on; it switches from one filtered selection set to
    ''' repeated nested picks.
    ''' </summary>
    <Browsable(True)>
    <Category("Function-Details")>
    <DisplayName("Selection subobject")>
    <Description("In case of 'manual selection' activation of this property means that clicking an attribute or subobject of a block then not the block-layer will be evaluated, instead the layer of the subobject will be used / Wenn 'Manuelle Selektion' aktiviert ist, dann bewirkt diese Einstellung, dass bei Blöcken nicht der Block-Einfügelayer verwendet wird, statt dessen wird der Layer des Sub-Elements des Block, z.B. der Layer des Attributs ausgewertet wird.")>
    <DefaultValue(GetType(Boolean), "False")>
    Public Property ManualSelectionSubObject As Boolean
        Get
            Return pManualSelectionSubObject
        End Get
        Set(value As Boolean)
            pManualSelectionSubObject = value
        End Set
    End Property

#End Region

End Class

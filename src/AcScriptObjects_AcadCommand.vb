' Sends a command string or LISP expression to the AutoCAD command line after making a configured
' layer, linetype, text, dimension and MLeader style, colour and lineweight current, and can
' restore the previous settings once the command has ended. executeFunction stores the current
' database values in the NonSerialized _saved fields, applies the configured values inside a
' locked transaction, rewrites the command string, attaches end-of-command handlers and then sends
' the string. CommandEndReached later detaches those handlers and writes the saved values back.
' For a plain command with auto-finalize on, an Application.Idle handler keeps sending ENTER until
' no command is running. The saved fields and the two handler flags carry state from the send to
' the later events, and isLisp must give the same answer when handlers are added and when they are
' removed.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors

Imports TORTERIO.CBox.CBoxBase
Imports TORTERIO.CBox.CBoxToolsCAD
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxConstants
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxTypeConverters

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOString
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn

#If "2012" > AcadVersion Then
Imports Autodesk.AutoCAD.EditorInput
#End If

''' <summary>
''' Serializable, so the configuration fields travel with the object while the NonSerialized _saved
''' fields only live for one run.
''' </summary>
<Serializable()> Public Class AcScriptObjects_AcadCommand
    Inherits CBoxBase


#Region "---------Current_Function-----ScriptDescription----"


    ''' <summary>
    ''' The German text is chosen whenever LanguageCodeShort starts with "de" in any letter case;
    ''' every other language gets English.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If LanguageCodeShort.ToUpper().StartsWith("DE") Then
                Return "Befehlsausführung (erweitert)"
            Else
                Return "Execute Command (Extended)"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The group name comes first, followed by a line break and then the text in the chosen
    ''' language.
    ''' </summary>
    Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper().StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf _
                             & "Befehlsaufruf erweitert: zuerst werden Eigenschaften wie Layer/Farbe/Linienstärke/...gesetzt, dann wird der Befehl selbst gestartet (Leerschritte dienen als Ersatz für <ENTER>)"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf _
                             & "Execute Command (Extended)" & vbCrLf _
                             & "First properties like current-layer/-color/-lineweight/-linetype/-tansparency will be set according to these settings, then the command will be called (so the objects created during this command will get these setting) and after the command is finished the current-settings are restored to their previous value (use spaces for <ENTER>)."
            End If
        End Get
    End Property

    ''' <summary>
    ''' The group label is looked up from the shared constants using the numeric language code.
    ''' </summary>
    Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return TORTERIO.CBox.CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
        End Get
    End Property
    Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property
    Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper().StartsWith("DE") Then
                Return "Befehlsausführung (erweitert)"
            Else
                Return "Execute Command (Extended)"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Long help text in German or English, chosen by the same language test as the other texts.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim RetDescriptions As String = ""
        If LanguageCodeShort.ToUpper().StartsWith("DE") Then
            RetDescriptions = "Diese Funktion startet einen Befehl über die Befehlszeile (oder ein LISP-Statement)." _
                            & vbCrLf & "(nur aus Kompatibilitätsgründen zu TORTERIO_AcScript)" _
                            & vbCrLf & "" _
                            & vbCrLf & "Die Einstellungen für Layer, Farbe, Linienstärke, Transparenz, ... werden vor Befehlsaufruf gesetzt, damit die erstellten Elemente diese Eigenschaften bekommen, danach werdend die Einstellungen wieder zurückgesetzt wie vor Befehlsaufruf." _
                            & vbCrLf & "" _
                            & vbCrLf & "Es wird empfohlen, eher auf LISP Statements zurückzugreifen, wenn innerhalb des Befehls Benutzereingaben erfolderlich wären. Z.B. dieses Statement" _
                            & vbCrLf & "(command ""_LINE"" ""0,0"" pause """" )" _
                            & vbCrLf & "Startet eine Linie bei 0,0 ... dann wird der Benutzer aufgefordert, einen Punkt zu zeigen, dann wird der Linienbefehl beendet."
        Else
            RetDescriptions = "This function starts a command by sending it to the commandline (or a LISP-Statement)." _
                            & vbCrLf & "" _
                            & vbCrLf & "The settings like layer, color, lineweight, transparency, ... will be set before the command is started, after the command is finished the settings of the drawing will be restore to the values before the command call started." _
                            & vbCrLf & "" _
                            & vbCrLf & "It is recommended to use LISP statements if inside the command user should do some steps like showing a point or enter a distance or something like that. E.g. this statement" _
                            & vbCrLf & "(command ""_LINE"" ""0,0"" pause """" )" _
                            & vbCrLf & "will start the line command with the first point at 0,0 ... then the user is asked to enter a second point, after that the line command is finished."
        End If
        Return RetDescriptions
    End Function

#End Region


    ''' <summary>
    ''' Only ret = True sits inside the Try, so the result is True and Path is not read.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim ret As Boolean = False
        Try
            ' Eigene Initialisierungen
            ret = True
        Catch ex As Exception
        End Try
        Return ret
    End Function

    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2018-11-15"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2024-10-04"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORLATIA,TORTERIO_*"
        End Get
    End Property

    ''' <summary>
    ''' These three settings, together with the name, colour and lineweight fields below, are the
    ''' serialized configuration of the step.
    ''' </summary>
    Private pCommandStr As String = ""
    Private pCommandRestoreProperties As Boolean = True
    Private pCommandAutoFinalize As Boolean = True

    ''' <summary>
    ''' Snapshot of the drawing state taken at the start of executeFunction. It is read back by
    ''' CommandEndReached or by the error path, and it is overwritten if executeFunction runs again
    ''' before a restore has happened.
    ''' </summary>
    <NonSerialized()> Private pLayer_saved As ObjectId
    ''' <summary>
    ''' 256 is the ByLayer colour index, so this default matches ColorMethod.ByLayer.
    ''' </summary>
    <NonSerialized()> Private pEntColor_saved As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
    <NonSerialized()> Private pEntLineWeight_saved As LineWeight = LineWeight.ByLayer
    <NonSerialized()> Private pEntLineType_saved As ObjectId
    <NonSerialized()> Private pEntTransparency_saved As String = ""
    <NonSerialized()> Private pEntTextStyleID_saved As ObjectId
    <NonSerialized()> Private pEntDimStyleID_saved As ObjectId
    ''' <summary>
    ''' This holds a full copy of the current dimension variables, not just a style id, so overrides
    ''' that differ from the named style come back too.
    ''' </summary>
    <NonSerialized()> Private pEntDimStyleData_saved As DimStyleTableRecord
    <NonSerialized()> Private pEntMLeaderStyleID_saved As ObjectId

    ''' <summary>
    ''' Defaults: layer "0", colour and linetype "byLayer". An empty style name means the current
    ''' style is left as it is.
    ''' </summary>
    Private pLayerName As String = "0"
    Private pEntColorStr As String = "byLayer"
    Private pEntLineWeight As LineWeight = LineWeight.ByLayer
    Private pEntLineTypeName As String = "byLayer"
    Private pEntTextStyleName As String = ""
    Private pEntDimStyleName As String = ""
    Private pEntMLeaderStyleName As String = ""

    ''' <summary>
    ''' Flag used to check whether the event handlers are in place to restore system variables (vars to be set false with removeEventHandler)
    ''' </summary>
    ''' <remarks></remarks>
    Private pEventHandlerActive As Boolean = False

    ''' <summary>
    ''' Flag used to check whether the QuiescentState handler is allocated int he eventhandler collections
    ''' </summary>
    ''' <remarks></remarks>
    Private pEventHandlerQuiescentActive As Boolean = False


    ''' <summary>
    ''' Returns True once the command string has been handed to the command line. Errors while
    ''' setting properties are reported through MessageAdd2 but do not stop the send. Only an
    ''' exception outside the inner transaction takes the restore-and-return-False path.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim ret As Boolean = False
        Try

            ' Save last setting

            pLayer_saved = AcadDoc.Database.Clayer
            ' The values are read before anything is changed, so both restore paths put back the
            ' state that was current before this call.
            pEntColor_saved = AcadDoc.Database.Cecolor
            pEntLineWeight_saved = AcadDoc.Database.Celweight
            pEntLineType_saved = AcadDoc.Database.Celtype

            pEntTextStyleID_saved = AcadDoc.Database.Textstyle
            pEntDimStyleID_saved = AcadDoc.Database.Dimstyle
            ' GetDimstyleData returns the active dimension variables, which may differ from the
            ' record that Dimstyle points to.
            pEntDimStyleData_saved = AcadDoc.Database.GetDimstyleData()
            pEntMLeaderStyleID_saved = AcadDoc.Database.MLeaderstyle


            ' A throw inside the inner Try skips Commit and is only logged. The command is still
            ' sent afterwards.
            Using acDocLock As DocumentLock = AcadDoc.LockDocument()
                Using acTrans As Transaction = AcadDoc.Database.TransactionManager.StartTransaction()
                    Try
                        Dim objId As ObjectId

                        ' A name that is empty or only spaces leaves the current layer unchanged.
                        If pLayerName.Trim().Length > 0 Then
                            objId = importSymbTableFromTemplate(pLayerName, "LayerTableId", AcadDoc.Database, acTrans)
                            ' If the template import gives no usable id, the layer is created in
                            ' the drawing. An error is logged only when both of these fail.
                            If Not objId.IsValid OrElse objId.IsErased Then objId = createLayer(acTrans, AcadDoc.Database, pLayerName, False)
                            If objId.IsValid Then
                                AcadDoc.Database.Clayer = objId
                            Else
                                MessageAdd2("Error creating layer during ExecuteCommandExtended / Fehler beim Anlegen des Layers während ExecuteCommandExtended ('" & pLayerName & "')", Nothing, MsgTypes.Fehler)
                                ret = False
                            End If
                        Else
                        End If

                        ' Unlike the layer, a missing linetype is not created. A failed import
                        ' leaves Celtype unchanged and logs an error.
                        If pEntLineTypeName.Trim().Length > 0 Then
                            objId = importSymbTableFromTemplate(pEntLineTypeName, "LinetypeTableId", AcadDoc.Database, acTrans)
                            If objId.IsValid AndAlso Not objId.IsErased Then

                                AcadDoc.Database.Celtype = objId

                            Else
                                MessageAdd2("Error creating linetype during AcadCommandExtended: / Fehler bei der Erstellung eines Linientyps: " & vbCrLf & pEntLineTypeName, Nothing, MsgTypes.Fehler)
                                ret = False
                            End If
                        Else
                        End If

                        ' Same pattern as the linetype: import from the template or leave the text
                        ' style unchanged.
                        If pEntTextStyleName.Trim().Length > 0 Then
                            objId = importSymbTableFromTemplate(pEntTextStyleName, "TextStyleTableId", AcadDoc.Database, acTrans)
                            If objId.IsValid AndAlso Not objId.IsErased Then

                                AcadDoc.Database.Textstyle = objId

                            Else
                                MessageAdd2("Error creating textstyle during AcadCommandExtended: / Fehler bei der Erstellung eines Textstils: " & vbCrLf & pEntTextStyleName, Nothing, MsgTypes.Fehler)
                                ret = False
                            End If
                        Else
                        End If
                        ' Setting Dimstyle only switches the id. SetDimstyleData then copies that
                        ' record's variables into the database, so the current dimension settings
                        ' really match the style.
                        If pEntDimStyleName.Trim().Length > 0 Then
                            objId = importSymbTableFromTemplate(pEntDimStyleName, "DimStyleTableId", AcadDoc.Database, acTrans)
                            If objId.IsValid AndAlso Not objId.IsErased Then
                                AcadDoc.Database.Dimstyle = objId
                                Dim objDStyleTR As DimStyleTableRecord = CType(acTrans.GetObject(objId, OpenMode.ForRead), DimStyleTableRecord)
                                AcadDoc.Database.SetDimstyleData(objDStyleTR)
                            Else
                                MessageAdd2("Error creating dimensionstyle during AcadCommandExtended: / Fehler beim Erstellen eines Bemaßungsstils: " & vbCrLf & pEntDimStyleName, Nothing, MsgTypes.Fehler)
                                ret = False
                            End If
                        Else
                        End If
                        If pEntMLeaderStyleName.Trim().Length > 0 Then
                            ' MLeader styles live in a dictionary rather than a symbol table, so
                            ' the dictionary import is used, and its argument order differs from
                            ' importSymbTableFromTemplate.
                            objId = importDictionaryFromTemplate("MLeaderStyleDictionaryId", pEntMLeaderStyleName, AcadDoc.Database, acTrans)
                            If objId.IsValid AndAlso Not objId.IsErased Then
                                AcadDoc.Database.MLeaderstyle = objId
                            Else
                                MessageAdd2("Error creating MLeaderstyle during AcadCommandExtended: / Fehler beim Erstellen eines Multiführungslinienstils: " & vbCrLf & pEntMLeaderStyleName, Nothing, MsgTypes.Fehler)
                                ret = False
                            End If
                        Else
                        End If

                        ' EntColor converts pEntColorStr on every read. A Nothing result leaves
                        ' Cecolor alone, while the lineweight is always applied.
                        If Not EntColor Is Nothing Then
                            AcadDoc.Database.Cecolor = EntColor
                        End If
                        AcadDoc.Database.Celweight = pEntLineWeight

                        acTrans.Commit()
                    Catch ex As Exception
                        MessageAdd2("Error preparing drawing properties (Layer) within AcadCommandExtended: / Fehler beim Einstellen von Zeichnungseigenschaften (Layer): " & vbCrLf & pLayerName, Nothing, MsgTypes.Fehler)
                        ret = False
                    End Try
                End Using
            End Using

            ' Working on a copy keeps CommandStr as the user wrote it. Appending ";" lets a bare
            ' "_INSERT" match "INSERT;" below, and for example "_CIRCLE;0,0;5" becomes
            ' "_CIRCLE;0,0;5;".
            Dim WorkCommandStr As String = CommandStr
            If Not WorkCommandStr.EndsWith(";") Then WorkCommandStr &= ";"

            ' in case of INSERT replace filemark with path from parameter
            If WorkCommandStr.ToUpper.IndexOf("INSERT;") >= 0 OrElse WorkCommandStr.ToUpper.IndexOf("EINFÜGE;") >= 0 Then
                ' For an INSERT, matched case-insensitively in either the English or the German
                ' command name, the block name is read from the semicolon-separated parts.
                Dim BlockName As String = TORTERIO_StringPart(WorkCommandStr, 1, ";")
                ' The search result is a two-field string separated by ";". Which field is empty
                ' selects how the block argument in CommandParts(1) is rewritten.
                Dim TemplatePath As String = CBoxToolsCAD.findBlockByName(BlockName, True, True, "")
                If TemplatePath.Length > 0 Then
                    Dim CommandParts As String() = WorkCommandStr.Split(";"c)
                    Dim TPath As String() = TemplatePath.Split(";"c)
                    ' Both fields empty: the argument stays as typed.
                    If TPath(0).Length = 0 AndAlso TPath(1).Length = 0 Then
                        ' pfad bereits vorcodiert über "="
                    ElseIf TPath(0).Length > 0 AndAlso TPath(1).Length = 0 Then
                        ' Only the first field set: it replaces the argument with backslashes
                        ' turned into forward slashes, so "a\b\c" becomes "a/b/c".
                        CommandParts(1) = TPath(0).Replace("\", "/")
                    ElseIf TPath(0).Length = 0 AndAlso TPath(1).Length > 0 Then
                        ' Only the second field set: it replaces the argument unchanged.
                        CommandParts(1) = TPath(1)

                    ElseIf TPath(0).Length > 0 AndAlso TPath(1).Length > 0 Then
                        ' import Block from Template definitions if possible

                        Using lockDoc As Autodesk.AutoCAD.ApplicationServices.DocumentLock = AcadDoc.LockDocument
                            Try
                                ' Both fields set: the block definition is copied into the drawing
                                ' from the template DWG named by the second field, and the
                                ' argument stays the same. Any failure is ignored, so INSERT is
                                ' still sent.
                                transferObjectFromTemplateDWG(TPath(1), GetType(BlockTableRecord).Name, AcadDoc.Database, MsgTypes.Fehler, "")
                            Catch ex As Exception
                            End Try
                        End Using ' doclock


                    End If

                    ' The split of a string ending in ";" has an empty last part, so joining it
                    ' back keeps the trailing ";".
                    WorkCommandStr = Join(CommandParts, ";")

                End If

            End If

            ' replace semicolons with <ENTER>
            If WorkCommandStr.Contains(";") Then WorkCommandStr = WorkCommandStr.Replace(";", vbCr)
            ' Each ";" becomes a carriage return that the command line reads as ENTER, so
            ' "_CIRCLE;0,0;5;" becomes "_CIRCLE", CR, "0,0", CR, "5", CR. This guard keeps a final
            ' CR in place.
            If Not WorkCommandStr.EndsWith(vbCr) Then WorkCommandStr &= vbCr

            ' activate event handler for reseting system-variables (DIMSTYLE, TEXTSTYLE, LAYER, CECOLOR, CELTIPE, CEWEIGHT)
            addEventHandler()
            ' The handlers are attached before the string is sent, so the end of the sent
            ' command cannot pass unseen. Auto-finalize is the only part that depends on
            ' pCommandAutoFinalize; a LISP statement is left to its own input (e.g. pause), so it
            ' gets no <ENTER>s while the user is asked. The restore handlers are attached even
            ' when CommandRestoreProperties is off, and are then just detached again.
            If pCommandAutoFinalize AndAlso Not isLisp() Then addEventHandlerQuiescent()

            ' execute commands in AcadConn using custom function
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand(WorkCommandStr)
            ' The result reports only the hand-over of the string; property problems above appear
            ' through MessageAdd2 instead.
            ret = True

        Catch ex As Exception
            ' No command was sent, so no end event will ever call CommandEndReached. The handlers
            ' are detached and the snapshot is written back here instead.
            MessageAdd2("Error occured during 'executeFunction' / Fehler bei der Durchführung von 'executeFunction'", ex, MsgTypes.Fehler)

            ' deaktivate event handler
            removeEventHandler()

            ' reseting system-variables (DIMSTYLE, TEXTSTYLE, LAYER, CECOLOR, CELTIPE, CEWEIGHT)
            If pCommandRestoreProperties Then
                ' This is the same restore as in CommandEndReached, but it targets the document
                ' passed in rather than the current document.
                Using acDocLock As DocumentLock = AcadDoc.LockDocument()
                    AcadDoc.Database.Clayer = pLayer_saved
                    AcadDoc.Database.Cecolor = pEntColor_saved
                    AcadDoc.Database.Celweight = pEntLineWeight_saved
                    AcadDoc.Database.Celtype = pEntLineType_saved

                    AcadDoc.Database.Textstyle = pEntTextStyleID_saved
                    AcadDoc.Database.Dimstyle = pEntDimStyleID_saved
                    AcadDoc.Database.SetDimstyleData(pEntDimStyleData_saved)
                    AcadDoc.Database.MLeaderstyle = pEntMLeaderStyleID_saved
                End Using
            End If
            ret = False
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Checks the stored CommandStr, not the rewritten copy. Trailing CRs are ignored, so "(princ)"
    ''' followed by CR counts as LISP. Leading blanks are not trimmed, so " (princ)" does not count.
    ''' </summary>
    Private Function isLisp() As Boolean
        Dim ret As Boolean = False
        If pCommandStr.StartsWith("(") AndAlso pCommandStr.Replace(vbCr, "").EndsWith(")") Then ret = True
        Return ret
    End Function


    ''' <summary>
    ''' Reports True from the moment the restore handlers are attached until CommandEndReached or
    ''' the error path detaches them, that is, while a restore is pending.
    ''' </summary>
    Public Overrides ReadOnly Property isActive As Boolean
        Get
            Return pEventHandlerActive
        End Get
    End Property

    ''' <summary>
    ''' Activates the Eventhandler for triggering the system-variables-reset after finishing the executeCommandExtended-process
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub addEventHandler()
        ' The flag stops a second executeFunction from attaching the same handler twice while one
        ' run is still pending.
        If Not pEventHandlerActive Then
            ' A LISP statement waits for EnteringQuiescentState on the editor. A plain command
            ' listens to CommandEnded, CommandCancelled and LispEnded, so any of these three ways
            ' of finishing triggers the restore.
            If isLisp() Then
                ' fires whenever the Editor comes to a state of idleness, which means no operation is running, regardless of whether it was initiated by a Command, a LISP command or an API call.
                AddHandler TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Editor.EnteringQuiescentState, AddressOf CommandEndReached

            Else
                AddHandler TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.CommandEnded, AddressOf CommandEndReached
                AddHandler TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.CommandCancelled, AddressOf CommandEndReached
                AddHandler TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.LispEnded, AddressOf CommandEndReached
            End If
            pEventHandlerActive = True
        End If
    End Sub


    ''' <summary>
    ''' Removes the Event-Handlers after resetting the system-variables (if pEventHandlerActive is still True
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub removeEventHandler()
        ' The flag prevents a double RemoveHandler. isLisp picks the same event set that
        ' addEventHandler attached, as long as CommandStr has not changed in between.
        If pEventHandlerActive Then
            If isLisp() Then
                RemoveHandler TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Editor.EnteringQuiescentState, AddressOf CommandEndReached
            Else
                RemoveHandler TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.CommandEnded, AddressOf CommandEndReached
                RemoveHandler TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.CommandCancelled, AddressOf CommandEndReached
                RemoveHandler TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.LispEnded, AddressOf CommandEndReached
            End If
            pEventHandlerActive = False
        End If
    End Sub

    ''' <summary>
    ''' event handler for reseting system-variables (DIMSTYLE, TEXTSTYLE, LAYER, CECOLOR, CELTIPE, CEWEIGHT)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CommandEndReached(sender As Object, e As EventArgs)
        Debug.Print("QuiescentReached.")
        ' Detaching first means that only the first of the attached events performs the restore;
        ' later events of the same run find no handler.
        removeEventHandler()

        ' Restores layer, colour, lineweight, linetype and the text, dimension and MLeader
        ' styles from the values captured at the start of executeFunction. The lock is needed
        ' because this runs from an event, not from inside a command.
        If pCommandRestoreProperties Then
            ' The restore targets whatever document is current when the event fires, not the
            ' document passed to executeFunction.
            Dim CurrAcDoc As Document = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            Using acDocLock As DocumentLock = CurrAcDoc.LockDocument()
                ' Any exception is swallowed, so the values assigned before a failing assignment
                ' stay restored and the rest keep the settings used by the command.
                Try
                    CurrAcDoc.Database.Clayer = pLayer_saved
                    CurrAcDoc.Database.Cecolor = pEntColor_saved
                    CurrAcDoc.Database.Celweight = pEntLineWeight_saved
                    CurrAcDoc.Database.Celtype = pEntLineType_saved
                    CurrAcDoc.Database.Textstyle = pEntTextStyleID_saved
                    CurrAcDoc.Database.Dimstyle = pEntDimStyleID_saved
                    CurrAcDoc.Database.SetDimstyleData(pEntDimStyleData_saved)
                    CurrAcDoc.Database.MLeaderstyle = pEntMLeaderStyleID_saved

                Catch ex As Exception
                End Try
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The flag keeps at most one Idle handler attached, however often executeFunction runs.
    ''' </summary>
    Private Sub addEventHandlerQuiescent()
        If Not pEventHandlerQuiescentActive Then
            ' Application.Idle is application-wide and fires repeatedly, so this handler must
            ' detach itself, which happens in QuiescentStateReached.
            AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle, AddressOf QuiescentStateReached
            pEventHandlerQuiescentActive = True
        End If
    End Sub


    Private Sub removeEventHandlerQuiescent()
        If pEventHandlerQuiescentActive Then
            RemoveHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle, AddressOf QuiescentStateReached
            pEventHandlerQuiescentActive = False
        End If
    End Sub

    ''' <summary>
    ''' Attached for a plain command, not a LISP statement. Application.Idle fires repeatedly.
    ''' While a command is still in progress, each idle pass sends one more &lt;ENTER&gt;. The
    ''' handler detaches on the first idle pass that finds no command running.
    ''' </summary>
    Private Sub QuiescentStateReached(sender As Object, e As EventArgs)
        Debug.Print("QuiescentReached.")

        ' check if a command is still kept open
        If TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.CommandInProgress <> "" Then
            ' send another <ENTER>
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand(vbCr)
        Else
            ' Once no command is in progress, no more ENTERs are sent and the Idle handler is
            ' removed.
            removeEventHandlerQuiescent()
        End If

    End Sub

    ''' <summary>
    ''' Stored exactly as given, without trimming. The semicolon and INSERT handling happens only on
    ''' the copy made in executeFunction.
    ''' </summary>
    <Browsable(True), DisplayName("Command"),
     Description("Command string to be called. As replacement for <ENTER> use ';' (semicolon). in most cases the better option is to use LISP to call a command like that: (command ""_LINE"" ""0,0"" pause "") "),
     Category("Function-Details")>
    Public Property CommandStr As String
        Get
            Return pCommandStr
        End Get
        Set(ByVal value As String)
            pCommandStr = value
        End Set
    End Property

    ''' <summary>
    ''' When False, both restore paths skip writing the snapshot back, so the settings applied
    ''' before the command stay current.
    ''' </summary>
    <Browsable(True), DefaultValue(True),
    DisplayName("Restore drawing settings after DrawFunc"),
    Description("If activated the drawing-settings changed before the command gets fired (e.g. LAYER) will be restored to the values before the DrawFunc was started." & vbCrLf _
                & "In case this is not activated the changes stay permanent for the next command."),
    Category("Function-Details")>
    Public Property CommandRestoreProperties As Boolean
        Get
            Return pCommandRestoreProperties
        End Get
        Set(ByVal value As Boolean)
            pCommandRestoreProperties = value
        End Set
    End Property

    ''' <summary>
    ''' All name setters share one pattern: values are trimmed, an empty value is accepted and means
    ''' the current setting is kept, and a name containing a disallowed character shows a message
    ''' box and keeps the previous value.
    ''' </summary>
    <Browsable(True), DefaultValue(""),
     DisplayName("Layer-Name"),
     Description("Name of the layer to create the object, if the Layer does not exist it will be created with default properties." & vbCrLf _
                  & "Name des Layers, auf welchem das Objekt zu erstellen ist, ist kein Layer angegeben, wird es auf dem aktuellen Layer erstellt."),
     Category("Function-Details")>
    Public Property LayerName As String
        Get
            Return pLayerName
        End Get
        Set(ByVal value As String)
            If value.Trim().Length = 0 Then
                pLayerName = value.Trim()
            ElseIf value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                If LanguageCodeShort.ToUpper().StartsWith("DE") Then
                    MsgBox("Layername enthält nicht zulässige Zeichen (nicht zulässig: '" & CBoxConstants.DisallowedCharForNAMES & "').")
                Else
                    MsgBox("Layername contains invalid characters (not allowed: '" & CBoxConstants.DisallowedCharForNAMES & "').")
                End If
            Else
                pLayerName = value.Trim()
            End If
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore: the colour is persisted through EntColorStr instead, and this property converts
    ''' to and from that string on every get and set.
    ''' </summary>
    <Browsable(True), XmlIgnore(),
     DisplayName("Ent-Color"),
     Description("Color of the entity." & vbCrLf _
                 & "Farbe, die verwendet werden soll."),
     Category("Function-Details"),
     Editor(GetType(AcColorConverter), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property EntColor() As Color
        Get
            Return CBoxToolsCAD.CBoxTypeConverters.ColorStrToColor(pEntColorStr)
        End Get
        Set(ByVal value As Color)
            pEntColorStr = CBoxToolsCAD.CBoxTypeConverters.ColorToColorStr(value)
        End Set
    End Property
    ''' <summary>
    ''' Hidden from the property grid. This is the serialized form behind EntColor.
    ''' </summary>
    <Browsable(False)>
    Public Property EntColorStr() As String
        Get
            Return pEntColorStr
        End Get
        Set(ByVal value As String)
            pEntColorStr = value
        End Set
    End Property

    ''' <summary>
    ''' Uses its own list of disallowed characters instead of the shared DisallowedCharForNAMES
    ''' constant.
    ''' </summary>
    <Browsable(True), DefaultValue("byLayer"),
     DisplayName("Ent-Linetype"),
     Description(
         "Name of the linetype to be used for the Entity, if the linetype does not exist in the drawing it will be created with 'byLayer'." & vbCrLf _
         & "Zu verwendender Linientyp, muss in der DWG schon definiert sein, sonst wird 'vonlayer' verwendet"),
     Category("Function-Details"),
     Editor(GetType(AcLineTypeConverter), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property EntLinetypeName() As String
        Get
            Return pEntLineTypeName
        End Get
        Set(ByVal value As String)
            Dim DisallowedChars As String = "\/|:;""'=*?<>"
            If value.Trim().Length = 0 Then
                pEntLineTypeName = value.Trim()
            ElseIf value.Trim.IndexOfAny(DisallowedChars) >= 0 Then
                MsgBox("Linetype-Name contains invalid characters (not allowed: '" & DisallowedChars & "')." & vbCrLf _
                       & "Linientyp-Name enthält ungültige Zeichen.")
            Else
                pEntLineTypeName = value.Trim()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Applied on every run with no empty case, and it defaults to ByLayer.
    ''' </summary>
    <Browsable(True),
     DisplayName("Ent-Lineweight"),
     Description("Entity-Lineweight to be used." & vbCrLf _
                 & "Zu verwendende Linienstärke."),
     Category("Function-Details"), TypeConverterAttribute(GetType(AcLineweightConverter))>
    Public Property EntLineweight() As LineWeight
        Get
            Return pEntLineWeight
        End Get
        Set(ByVal value As LineWeight)
            pEntLineWeight = value
        End Set
    End Property

    ''' <summary>
    ''' Applied through both Dimstyle and SetDimstyleData in executeFunction.
    ''' </summary>
    <Browsable(True), DefaultValue(""),
     DisplayName("DimStyle-Name"),
     Description(
         "Name of the dimension-style to make current before command is sent." & vbCrLf _
&
         "Name des Bemaßungsstils, der aktuell zu setzen ist."),
     Category("Function-Details Styles")>
    Public Property DimStyleName As String
        Get
            Return pEntDimStyleName
        End Get
        Set(ByVal value As String)
            If value.Trim().Length = 0 Then
                pEntDimStyleName = value.Trim()
            ElseIf value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                MsgBox("DimStyle-Name contains invalid characters (not allowed: '" & CBoxConstants.DisallowedCharForNAMES & "')." & vbCrLf _
                       & "Bemaßungsstil-Name enthält ungültige Zeichen.")
            Else
                pEntDimStyleName = value.Trim()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Made current with the Textstyle setting after a template import.
    ''' </summary>
    <Browsable(True), DefaultValue(""),
     DisplayName("TextStyle-Name"),
     Description(
         "Name of the textstyle to make current before command is sent." & vbCrLf _
&
         "Name des Textstils, der aktuell zu setzen ist."),
     Category("Function-Details Styles")>
    Public Property TextStyleName As String
        Get
            Return pEntTextStyleName
        End Get
        Set(ByVal value As String)
            If value.Trim().Length = 0 Then
                pEntTextStyleName = value.Trim()
            ElseIf value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                MsgBox("TextStyle-Name contains invalid characters (not allowed: '" & CBoxConstants.DisallowedCharForNAMES & "')." & vbCrLf _
                       & "Textstil-Name enthält ungültige Zeichen.")
            Else
                pEntTextStyleName = value.Trim()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Resolved through the MLeader style dictionary rather than a symbol table.
    ''' </summary>
    <Browsable(True), DefaultValue(""),
DisplayName("MLeaderStyle-Name"),
Description(
 "Name of the MLeader-style to make current before command is sent." & vbCrLf _
&
 "Name des Multiführungslinienstils, der aktuell zu setzen ist."),
Category("Function-Details Styles")>
    Public Property MLeaderStyleName As String
        Get
            Return pEntMLeaderStyleName
        End Get
        Set(ByVal value As String)
            If value.Trim().Length = 0 Then
                pEntMLeaderStyleName = value.Trim()
            ElseIf value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                MsgBox("MLeaderStyle-Name contains invalid characters (not allowed: '" & CBoxConstants.DisallowedCharForNAMES & "')." & vbCrLf _
                       & "Multiführungslinienstil-Name enthält ungültige Zeichen.")
            Else
                pEntMLeaderStyleName = value.Trim()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only consulted for commands that are not LISP. When True, executeFunction attaches the Idle
    ''' handler that sends ENTER while a command is still running.
    ''' </summary>
    <Browsable(True), DefaultValue(True)>
    <DisplayName("Command finalize automatically")>
    <Description("If the current command is not finshed (e.g. waiting for <ENTER>), missing <ENTER> will be sent to the command line (not for a LISP statement, which may wait for the user with pause).")>
    <Category("Function-Details")>
    Public Property CommandAutoFinalize As Boolean
        Get
            Return pCommandAutoFinalize
        End Get
        Set(ByVal value As Boolean)
            pCommandAutoFinalize = value
        End Set
    End Property

End Class

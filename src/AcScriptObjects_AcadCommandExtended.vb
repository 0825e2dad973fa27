' Runs an AutoCAD command line or LISP expression after first making a chosen layer, colour,
' lineweight, linetype, text style, dimension style and MLeader style current, so that the objects
' the command creates take those settings. executeFunction saves the drawing's current values and
' sets the new ones inside one document lock and transaction. It then rewrites the command string,
' attaches end-of-command handlers and sends the command. When the command ends, CommandEndReached
' detaches the handlers and, if CommandRestoreProperties is set, writes the saved values back. The
' ribbon icon property derives a PNG name from the first word of the command and looks for it in
' an ICONS folder beside the application folder.
#Region "Imports und Optionen"
Imports System
Imports System.Reflection
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Windows
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.BoundaryRepresentation
Imports Autodesk.AutoCAD.DatabaseServices.filters
Imports Exception = System.Exception
<Assembly: CommandClass(GetType(TORTERIO.CBox.AcScriptObjects_AcadCommandExtended))> 
#End Region
''' <summary>
''' Only the settings that describe the step are serialized; the drawing values captured at run time
''' are marked NonSerialized because they hold ObjectIds and records that belong to one open drawing
''' session.
''' </summary>
<Serializable()> _
    Public Class AcScriptObjects_AcadCommandExtended : Inherits CBoxBase
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The raw command as the user typed it, in which ';' stands for Enter; a value that starts
        ''' with '(' and ends with ')' is treated as LISP by isLisp.
        ''' </summary>
        Private pCommandStr As String = ""
        ''' <summary>
        ''' Decides whether CommandEndReached and the error path in executeFunction write the saved
        ''' drawing settings back; with False, the settings made before the command stay current
        ''' afterwards.
        ''' </summary>
        Private pCommandRestoreProperties As Boolean = True
        ''' <summary>
        ''' The fields from here to pEntMLeaderStyleID_saved are filled at the start of
        ''' executeFunction and read only when settings are restored, so they are meaningful only
        ''' between a run and its matching end event.
        ''' </summary>
        <NonSerialized()> _
        Private pLayer_saved As ObjectId
        <NonSerialized()> _
        Private pEntColor_saved As Color = color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByLayer, 256)
        <NonSerialized()> _
        Private pEntLineWeight_saved As LineWeight = LineWeight.ByLayer
        <NonSerialized()> _
        Private pEntLineType_saved As ObjectId
        <NonSerialized()> _
        Private pEntTransparency_saved As String = ""
        <NonSerialized()> _
            Private pEntTextStyleID_saved As ObjectId
        <NonSerialized()> _
            Private pEntDimStyleID_saved As ObjectId
        ''' <summary>
        ''' The whole dimension variable set is stored, not just the style id, because the run calls
        ''' SetDimstyleData and that call changes the current dimension variables apart from the
        ''' Dimstyle id.
        ''' </summary>
        <NonSerialized()> _
            Private pEntDimStyleData_saved As DimStyleTableRecord
        <NonSerialized()> _
            Private pEntMLeaderStyleID_saved As ObjectId

        ''' <summary>
        ''' Plain text may hold a pattern between '&lt;' and '&gt;' that getLayerName resolves
        ''' against the current layer name during each run.
        ''' </summary>
        Private pLayerName As String = ""
        ''' <summary>
        ''' Colour is kept as text so it can be serialized; EntColor converts it to and from an
        ''' AutoCAD Color.
        ''' </summary>
        Private pEntColorStr As String = "byLayer"
        Private pEntLineWeight As LineWeight = LineWeight.ByLayer
        ''' <summary>
        ''' An empty name leaves the current linetype unchanged during a run; any other name is
        ''' imported from a template and made current.
        ''' </summary>
        Private pEntLineTypeName As String = "byLayer"
        ''' <summary>
        ''' For these three style names, empty means "leave the current style as it is".
        ''' </summary>
        Private pEntTextStyleName As String = ""
        Private pEntDimStyleName As String = ""
        Private pEntMLeaderStyleName As String = ""

        ''' <summary>
        ''' Cached result of UserDef_RibbonIconFilename; it keeps its last value when a later lookup
        ''' finds no icon files.
        ''' </summary>
        Private pRibbonIconFilename As String = ""
        Private pRibbonIconFilenameEvaluated As Boolean = False
        ''' <summary>
        ''' Compared with CommandStr to decide whether the icon lookup has to run again.
        ''' </summary>
        Private pCommandStrEvaluated As String = ""
        ''' <summary>
        ''' The folder test runs once and its result is kept in members shared through the base
        ''' class; the file test runs while pRibbonIconFilenameEvaluated is False or the command
        ''' differs from pCommandStrEvaluated.
        ''' </summary>
        Public Overrides ReadOnly Property UserDef_RibbonIconFilename As String
            Get
                If pRibbonIconsFolderEvaluated = False Then
                    ' The icons folder is looked up relative to the application's own folder, one
                    ' level up, in a subfolder named ICONS.
                    Dim l_folderTest As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "..\ICONS")
                    If My.Computer.FileSystem.DirectoryExists(l_folderTest) Then
                        pRibbonIconsFolder = l_folderTest
                        pRibbonIconsFolderValid = True
                    End If
                    pRibbonIconsFolderEvaluated = True
                End If

                If pRibbonIconsFolderValid = True Then
                    ' The icon is looked up from the command text, so editing CommandStr can
                    ' change which icon is returned.
                    If pRibbonIconFilenameEvaluated = False OrElse pCommandStrEvaluated <> CommandStr Then
                        Dim l_iconINIname As String = getImageFileNameByCommandName()
                        ' A LISP command or one that reduces to nothing yields an empty name, and
                        ' then no file is searched and the earlier cached value is returned.
                        If Not String.IsNullOrEmpty(l_iconINIname) Then
                            Dim l_pic16x16X As String = "CBOX_ACADCOMMANDEXTENDED_" & l_iconINIname & "_16x16.png"
                            Dim l_pic32x32 As String = "CBOX_ACADCOMMANDEXTENDED_" & l_iconINIname & "_32x32.png"

                            ' Both sizes must exist before a command-specific icon is used; e.g.
                            ' "_LINE;0,0" gives the name LINE and needs
                            ' CBOX_ACADCOMMANDEXTENDED_LINE_16x16.png and ..._32x32.png.
                            If My.Computer.FileSystem.FileExists(My.Computer.FileSystem.CombinePath(pRibbonIconsFolder, l_pic16x16X)) AndAlso _
                            My.Computer.FileSystem.FileExists(My.Computer.FileSystem.CombinePath(pRibbonIconsFolder, l_pic32x32)) Then
                                ' The returned path has "_16x16" removed, e.g.
                                ' ...\ICONS\CBOX_ACADCOMMANDEXTENDED_LINE.png, so the caller gets
                                ' one base name without a size suffix.
                                pRibbonIconFilename = My.Computer.FileSystem.CombinePath(pRibbonIconsFolder, l_pic16x16X.Replace("_16x16", ""))
                            Else
                                ' When the command-specific pair is missing, the generic pair for
                                ' this step is tried instead, under the same both-sizes rule.
                                l_pic16x16X = "CBOX_ACADCOMMANDEXTENDED_16x16.png"
                                l_pic32x32 = "CBOX_ACADCOMMANDEXTENDED_32x32.png"
                                If My.Computer.FileSystem.FileExists(My.Computer.FileSystem.CombinePath(pRibbonIconsFolder, l_pic16x16X)) AndAlso _
                                    My.Computer.FileSystem.FileExists(My.Computer.FileSystem.CombinePath(pRibbonIconsFolder, l_pic32x32)) Then
                                    pRibbonIconFilename = My.Computer.FileSystem.CombinePath(pRibbonIconsFolder, l_pic16x16X.Replace("_16x16", ""))
                                End If
                            End If
                        End If
                        ' Marked as evaluated even when neither pair was found, so the file system
                        ' is not probed again on every read.
                        pRibbonIconFilenameEvaluated = True
                    End If
                End If

                Return pRibbonIconFilename
            End Get
        End Property

        ''' <summary>
        ''' Turns the command text into an icon name: upper-cased, cut to the text before the first
        ''' ';', with '_', '.' and '-' removed. "-insert;door" becomes "INSERT"; "(command ...)"
        ''' becomes empty.
        ''' </summary>
        Private Function getImageFileNameByCommandName() As String
            Dim retVal As String = ""
            If Not String.IsNullOrEmpty(CommandStr) Then
                Dim l_commandStrUpper As String = CommandStr.Trim.ToUpper
                ' The ';' cut keeps only the command word and drops the arguments that follow it.
                If l_commandStrUpper.Contains(";") Then l_commandStrUpper = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(l_commandStrUpper, 0, ";")
                ' The characters removed here are AutoCAD's command-line prefixes (international
                ' '_', built-in '.', no-dialog '-'), so "_.-LINE" and "LINE" map to the same icon
                ' name.
                l_commandStrUpper = l_commandStrUpper.Replace("_", "")
                l_commandStrUpper = l_commandStrUpper.Replace(".", "")
                l_commandStrUpper = l_commandStrUpper.Replace("-", "")
                ' LISP expressions give no icon name at all.
                If l_commandStrUpper.StartsWith("(") Then l_commandStrUpper = ""
                If l_commandStrUpper.Trim.Length > 0 Then retVal = l_commandStrUpper.Trim
            End If
            Return retVal
        End Function

        ''' <summary>
        ''' The German text is chosen when the short language code starts with "DE" in any letter
        ''' case; any other code gets English.
        ''' </summary>
        Public Overrides ReadOnly Property AcScriptItemName As String
            Get
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    Return "Befehlsausführung (erweitert)"
                Else
                    Return "Execute Command (Extended)"
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property AcScriptItemDescription As String
            Get
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    Return Me.AcScriptItemGroupName & ": " & vbCrLf & _
                    "Befehlsaufruf erweitert: zuerst werden Eigenschaften wie Layer/Farbe/Linienstärke/...gesetzt, dann wird der Befehl selbst gestartet (Leerschritte dienen als Ersatz für <ENTER>)"
                Else
                    Return Me.AcScriptItemGroupName & ": " & vbCrLf & _
                           "Execute Command (Extended)" & vbCrLf & _
                           "First properties like current-layer/-color/-lineweight/-linetype/-tansparency will be set according to these settings, then the command will be called (so the objects created during this command will get these setting) and after the command is finished the current-settings are restored to their previous value (use spaces for <ENTER>)."
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property AcScriptItemGroupName As String
            Get
                Return CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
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
                    Return "Befehlsausführung (erweitert)"
                Else
                    Return "Execute Command (Extended)"
                End If
            End Get
        End Property


        ''' <summary>
        ''' Long help text for this step, built as paragraphs separated by blank lines; it includes
        ''' a LISP example in which pause waits for user input.
        ''' </summary>
        Public Overrides Function AcScriptItemDescriptionsLong() As String
            Dim retVal As String = ""
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                retVal = "Diese Funktion startet einen Befehl über die Befehlszeile (oder ein LISP-Statement)."
                retVal &= vbNewLine
                retVal &= vbNewLine & "Die Einstellungen für Layer, Farbe, Linienstärke, Transparenz, ... werden vor Befehlsaufruf gesetzt, damit die erstellten Elemente diese Eigenschaften bekommen, danach werdend die Einstellungen wieder zurückgesetzt wie vor Befehlsaufruf."
                retVal &= vbNewLine
                retVal &= vbNewLine & "Es wird empfohlen, eher auf LISP Statements zurückzugreifen, wenn innerhalb des Befehls Benutzereingaben erfolderlich wären. Z.B. dieses Statement"
                retVal &= vbNewLine & "(command ""_LINE"" ""0,0"" pause """" )"
                retVal &= vbNewLine & "Startet eine Linie bei 0,0 ... dann wird der Benutzer aufgefordert, einen Punkt zu zeigen, dann wird der Linienbefehl beendet."
            Else
                retVal = "This function starts a command by sending it to the commandline (or a LISP-Statement)."
                retVal &= vbNewLine
                retVal &= vbNewLine & "The settings like layer, color, lineweight, transparency, ... will be set before the command is started, after the command is finished the settings of the drawing will be restore to the values before the command call started."
                retVal &= vbNewLine
                retVal &= vbNewLine & "It is recommended to use LISP statements if inside the command user should do some steps like showing a point or enter a distance or something like that. E.g. this statement"
                retVal &= vbNewLine & "(command ""_LINE"" ""0,0"" pause """" )"
                retVal &= vbNewLine & "will start the line command with the first point at 0,0 ... then the user is asked to enter a second point, after that the line command is finished."
            End If
            Return retVal
        End Function

        Public Overrides ReadOnly Property DateFunctionLastUpdate As String
            Get
                Return "2024-10-04"
            End Get
        End Property

        ''' <summary>
        ''' Does no setup; the Try only sets True, so the call always reports success.
        ''' </summary>
        Public Overrides Function initAssembly(Path As String) As Boolean
            Dim retVal As Boolean = False

            Try

                retVal = True

            Catch ex As Exception
            End Try

            Return retVal
        End Function

        ''' <summary>
        ''' Returns True once the command has been handed to the command line, not when it has
        ''' finished; the command runs afterwards and its end is caught by CommandEndReached.
        ''' </summary>
        Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
            Dim retVal As Boolean = False
            Try
                'Storing Properties

                pLayer_saved = AcadDoc.Database.Clayer
                ' The values are read before any change, because the restore in CommandEndReached
                ' and in the Catch below writes back exactly these fields.
                pEntColor_saved = AcadDoc.Database.Cecolor
                pEntLineWeight_saved = AcadDoc.Database.Celweight
                pEntLineType_saved = AcadDoc.Database.Celtype
                pEntTextStyleID_saved = AcadDoc.Database.Textstyle
                pEntDimStyleID_saved = AcadDoc.Database.Dimstyle
                pEntDimStyleData_saved = AcadDoc.Database.GetDimstyleData()
                pEntMLeaderStyleID_saved = AcadDoc.Database.MLeaderstyle

                'changes in database
                Dim AcadLock As DocumentLock = Nothing
                ' All the symbol table changes below share one document lock and one transaction,
                ' both released in the Finally block of the inner Try.
                Dim AcadTrans As Transaction = Nothing
                'Use Template to create Layer based on ACAD
                Dim l_LayerNameNEW As String = pLayerName
                Try
                    AcadLock = AcadDoc.LockDocument
                    AcadTrans = AcadDoc.Database.TransactionManager.StartTransaction

                    ' The name of the layer current right now is the input against which a '<...>'
                    ' pattern in LayerName is matched.
                    Dim l_LayerNameCurrent As String = DirectCast(AcadTrans.GetObject(AcadDoc.Database.Clayer, OpenMode.ForRead), LayerTableRecord).Name
                    l_LayerNameNEW = getLayerName(l_LayerNameCurrent)

                    ' An empty result from getLayerName means the current layer is left as it is.
                    If l_LayerNameNEW.Trim.Length > 0 Then
                        ' A template copy is tried first; only if that gives no usable id is a
                        ' plain layer created under the same name.
                        Dim l_LayerIdNEW As ObjectId = CBoxToolsCAD.importSymbTableFromTemplate(l_LayerNameNEW, "LayerTableId", AcadDoc.Database, AcadTrans, MsgTypes.ApplicationWarning)
                        If Not l_LayerIdNEW.IsValid OrElse l_LayerIdNEW.IsErased Then
                            l_LayerIdNEW = CBoxToolsCAD.createLayer(AcadTrans, AcadDoc.Database, l_LayerNameNEW, False)
                        End If
                        ' The layer becomes current only when an id was obtained; otherwise an
                        ' error is reported and the other settings are still applied.
                        If l_LayerIdNEW.IsValid = True Then
                            AcadDoc.Database.Clayer = l_LayerIdNEW
                        Else
                            MessageAdd2("Error creating layer during ExecuteCommandExtended / Fehler beim Anlegen des Layers während ExecuteCommandExtended ('" & l_LayerNameNEW & "')", Nothing, MsgTypes.ApplicationError, False, Nothing)
                            retVal = False
                        End If
                    Else
                        'layer will not be changed
                    End If


                    'Use Templates to create Linetype - Style based on ACAD
                    If pEntLineTypeName.Trim.Length > 0 Then
                        ' Linetypes, text styles and dimension styles come only from the template;
                        ' unlike layers, nothing is created when the import fails.
                        Dim l_LinetypeIdNEW As ObjectId = CBoxToolsCAD.importSymbTableFromTemplate(pEntLineTypeName, "LinetypeTableId", AcadDoc.Database, AcadTrans, MsgTypes.ApplicationWarning)
                        If l_LinetypeIdNEW.IsValid AndAlso Not l_LinetypeIdNEW.IsErased Then
                            AcadDoc.Database.Celtype = l_LinetypeIdNEW
                        Else
                            MessageAdd2("Error creating linetype during AcadCommandExtended: / Fehler bei der Erstellung eines Linientyps: " & vbNewLine & pEntLineTypeName, Nothing, MsgTypes.ApplicationError, False, Nothing)
                            retVal = False
                        End If
                    Else
                        'linetype keeps unchanged
                    End If

                    'Use Templates to create Textstyle based on ACAD
                    If pEntTextStyleName.Trim.Length > 0 Then
                        Dim l_textstyleIDnew As ObjectId = CBoxToolsCAD.importSymbTableFromTemplate(pEntTextStyleName, "TextStyleTableId", AcadDoc.Database, AcadTrans, MsgTypes.ApplicationWarning)
                        If l_textstyleIDnew.IsValid AndAlso Not l_textstyleIDnew.IsErased Then
                            AcadDoc.Database.Textstyle = l_textstyleIDnew
                        Else
                            MessageAdd2("Error creating textstyle during AcadCommandExtended: / Fehler bei der Erstellung eines Textstils: " & vbNewLine & pEntTextStyleName, Nothing, MsgTypes.ApplicationError, False, Nothing)
                            retVal = False
                        End If
                    Else
                        'Textstyle keeps unchanged
                    End If

                    'Use Templates to create Dimension Style based on ACAD
                    If pEntDimStyleName.Trim.Length > 0 Then
                        Dim l_dimstyleIDnew As ObjectId = CBoxToolsCAD.importSymbTableFromTemplate(pEntDimStyleName, "DimStyleTableId", AcadDoc.Database, AcadTrans, MsgTypes.ApplicationWarning)
                        If l_dimstyleIDnew.IsValid AndAlso Not l_dimstyleIDnew.IsErased Then
                            AcadDoc.Database.Dimstyle = l_dimstyleIDnew
                            ' Setting Dimstyle alone changes only the current style id;
                            ' SetDimstyleData also copies the record's variables into the current
                            ' dimension settings, so new dimensions look like the style.
                            AcadDoc.Database.SetDimstyleData(CType(AcadTrans.GetObject(l_dimstyleIDnew, OpenMode.ForRead), DimStyleTableRecord))
                        Else
                            MessageAdd2("Error creating dimensionstyle during AcadCommandExtended: / Fehler beim Erstellen eines Bemaßungsstils: " & vbNewLine & pEntDimStyleName, Nothing, MsgTypes.ApplicationError, False, Nothing)
                            retVal = False
                        End If
                    Else
                        'DimStyle keeps unchanged
                    End If

                    'Use Templates to create MLeader Style based on ACAD
                    If pEntMLeaderStyleName.Trim.Length > 0 Then
                        ' MLeader styles live in a named dictionary rather than a symbol table, so
                        ' a dictionary import is used, with the argument order swapped compared
                        ' with the symbol table import.
                        Dim l_MLeaderstyleIDnew As ObjectId = CBoxToolsCAD.importDictionaryFromTemplate("MLeaderStyleDictionaryId", pEntMLeaderStyleName, AcadDoc.Database, AcadTrans, MsgTypes.ApplicationWarning)
                        If l_MLeaderstyleIDnew.IsValid AndAlso Not l_MLeaderstyleIDnew.IsErased Then
                            AcadDoc.Database.MLeaderstyle = l_MLeaderstyleIDnew
                        Else
                            MessageAdd2("Error creating MLeaderstyle during AcadCommandExtended: / Fehler beim Erstellen eines Multiführungslinienstils: " & vbNewLine & pEntMLeaderStyleName, Nothing, MsgTypes.ApplicationError, False, Nothing)
                            retVal = False
                        End If
                    Else
                        'MLeaderstyle keeps unchanged
                    End If

                    'Setting of the Entity-Style properties

                    If Not EntColor Is Nothing Then AcadDoc.Database.Cecolor = EntColor
                    ' The lineweight is always written, so the default ByLayer also replaces
                    ' whatever lineweight was current before the run.
                    AcadDoc.Database.Celweight = pEntLineWeight

                    ' The commit runs after all the settings are made; if an exception is thrown
                    ' first, the Catch below reports it and the Finally disposes the transaction
                    ' without a commit.
                    AcadTrans.Commit()

                Catch ex As Exception
                    MessageAdd2("Error preparing drawing properties (Layer) within AcadCommandExtended: / Fehler beim Einstellen von Zeichnungseigenschaften (Layer): " & vbNewLine & l_LayerNameNEW, Nothing, MsgTypes.ApplicationError, False, Nothing)
                    retVal = False
                Finally
                    ' The transaction is disposed before the lock is released, the reverse of the
                    ' order in which they were taken.
                    If Not AcadTrans Is Nothing Then
                        AcadTrans.Dispose()
                        AcadTrans = Nothing
                    End If
                    If Not AcadLock Is Nothing Then
                        AcadLock.Dispose()
                        AcadLock = Nothing
                    End If
                End Try


                Dim l_CommandStr As String = CommandStr
                ' A trailing ';' is added so that, after the conversion further down, the last
                ' argument is confirmed with Enter.
                If Not l_CommandStr.EndsWith(";") Then l_CommandStr &= ";" '<----- Diese Semikolons werden folgend in <ENTER> umgewandelt

                'Test if the command is insert: keep in mind that the blocks' layers will be taken into account using templates.
                If l_CommandStr.ToUpper.IndexOf("INSERT;") >= 0 OrElse _
                l_CommandStr.ToUpper.IndexOf("EINFÜGE;") >= 0 Then

                    ' The second ';'-separated segment is the block name, e.g.
                    ' "-INSERT;DOOR;0,0;1;1;0" gives DOOR.
                    Dim l_blockName As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(l_CommandStr, 1, ";")
                    Dim l_blockfileName As String = CBoxToolsCAD.findBlockByName(l_blockName, True, True, "")
                    If l_blockfileName.Length > 0 Then
                        Dim l_CommandParts() As String = l_CommandStr.Split(New Char() {";"c})
                        ' The block search result is read as two ';'-separated parts, a file path
                        ' in part 0 and a template block name in part 1; the code indexes both, so
                        ' the result must contain a ';'.
                        Dim l_CommandFile() As String = l_blockfileName.Split(New Char() {";"c})

                        If l_CommandFile(0).Length = 0 AndAlso l_CommandFile(1).Length = 0 Then
                            'nothing to change
                        ElseIf l_CommandFile(0).Length > 0 AndAlso l_CommandFile(1).Length = 0 Then
                            ' A file path alone replaces the block name, with '\' turned into '/'
                            ' because the command line accepts forward slashes in a path.
                            l_CommandParts(1) = l_CommandFile(0).Replace("\", "/")
                        ElseIf l_CommandFile(0).Length = 0 AndAlso l_CommandFile(1).Length > 0 Then
                            ' A name alone replaces the block name the user typed.
                            l_CommandParts(1) = l_CommandFile(1)
                        ElseIf l_CommandFile(0).Length > 0 AndAlso l_CommandFile(1).Length > 0 Then

                            ' With both parts present, the block definition is copied from the
                            ' template drawing under its own lock, and the block name in the
                            ' command is left unchanged. Errors in the copy are ignored, so the
                            ' command is still sent.
                            Dim l_blockLock As DocumentLock = Nothing
                            Try
                                l_blockLock = AcadDoc.LockDocument
                                CBoxToolsCAD.transferObjectFromTemplateDWG(l_CommandFile(1), GetType(BlockTableRecord).Name, AcadDoc.Database, MsgTypes.ApplicationError, "")
                            Catch ex As Exception
                            Finally
                                If Not l_blockLock Is Nothing Then
                                    l_blockLock.Dispose()
                                    l_blockLock = Nothing
                                End If
                            End Try

                        End If
                        ' The segments are joined again with ';' so the conversion below treats
                        ' rewritten and unchanged commands alike.
                        l_CommandStr = Join(l_CommandParts, ";")
                    End If
                End If

                ' Each ';' becomes a carriage return, which the command line reads as Enter, e.g.
                ' "_LINE;0,0;5,5;" becomes "_LINE", CR, "0,0", CR, "5,5", CR.
                If l_CommandStr.Contains(";") Then l_CommandStr = l_CommandStr.Replace(";", vbCr)
                If Not l_CommandStr.EndsWith(vbCr) Then l_CommandStr &= vbCr

                ' The handlers are attached before the command is sent, so the end event cannot
                ' fire before anyone is listening.
                addEventHandler()
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand(l_CommandStr)

                retVal = True
            Catch ex As Exception
                MessageAdd2("Error occured during 'executeFunction' / Fehler bei der Durchführung von 'executeFunction'", ex, MsgTypes.ApplicationError, False, Nothing)
                ' No end event will follow on this path, so the handlers are detached and the
                ' saved settings are written back here, under a document lock of its own (the
                ' one above is released by now).
                removeEventHandler()

                ' Only the settings are restored here; the symbol table records that were imported
                ' or created above stay in the drawing.
                If pCommandRestoreProperties Then
                    'Restoring of the drawing properties
                    Using l_restoreLock As DocumentLock = AcadDoc.LockDocument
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

                retVal = False
            Finally

            End Try

            Return retVal
        End Function

        ''' <summary>
        ''' True from the moment the command is sent until its end event has been handled, i.e.
        ''' while the step is waiting for the command to finish.
        ''' </summary>
        Public Overrides ReadOnly Property isActive As Boolean
            Get
                Return pEventHandlerActive
            End Get
        End Property

        ''' <summary>
        ''' Reads pCommandStr as it is, without trimming, so leading spaces or a trailing ';' make a
        ''' LISP expression count as a plain command.
        ''' </summary>
        Private Function isLisp() As Boolean
            Dim retVal As Boolean = False
            ' Carriage returns are ignored before the closing parenthesis is checked, so "(...)"
            ' followed by CR still counts as LISP.
            If pCommandStr.StartsWith("(") AndAlso pCommandStr.Replace(vbCr, "").EndsWith(")") Then
                retVal = True
            Else
                retVal = False
            End If
            Return retVal
        End Function

        ''' <summary>
        ''' Guards addEventHandler and removeEventHandler so each handler set is attached at most
        ''' once and detached only when it is attached.
        ''' </summary>
        Private pEventHandlerActive As Boolean = False
        Private Sub addEventHandler()
            If pEventHandlerActive = True Then
            Else
                ' LISP runs are watched through the editor becoming quiescent, that is, idle and
                ' waiting for input; plain commands are watched through the document's ended,
                ' cancelled and LISP-ended events.
                If isLisp() = True Then
                    AddHandler TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Editor.EnteringQuiescentState, AddressOf CommandEndReached
                Else
                    AddHandler TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.CommandEnded, AddressOf CommandEndReached
                    AddHandler TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.CommandCancelled, AddressOf CommandEndReached
                    AddHandler TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.LispEnded, AddressOf CommandEndReached
                End If
                pEventHandlerActive = True
            End If
        End Sub
        ''' <summary>
        ''' isLisp is called again to choose which set to detach, so CommandStr must not be changed
        ''' while isActive is True or the wrong set is removed.
        ''' </summary>
        Private Sub removeEventHandler()
            If pEventHandlerActive = False Then
            Else
                If isLisp() = True Then
                    RemoveHandler TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Editor.EnteringQuiescentState, AddressOf CommandEndReached
                Else
                    RemoveHandler TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.CommandEnded, AddressOf CommandEndReached
                    RemoveHandler TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.CommandCancelled, AddressOf CommandEndReached
                    RemoveHandler TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.LispEnded, AddressOf CommandEndReached
                End If
                pEventHandlerActive = False
            End If
        End Sub

        ''' <summary>
        ''' Shared by every attached event, so whichever fires first ends the wait.
        ''' </summary>
        Private Sub CommandEndReached(ByVal sender As Object, ByVal e As EventArgs)
            Debug.Print("QuiescentReached.")
            ' The handlers are detached before anything else so that further events from the same
            ' command, such as a cancel after an end, do not run the restore a second time.
            removeEventHandler()

            ' Layer, colour, lineweight, linetype and the text, dimension and MLeader styles are
            ' restored here, as on the error path.
            If pCommandRestoreProperties = True Then
                'Restoring of the drawing properties
                Dim l_doc As Document = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                Dim Acadlock As DocumentLock = Nothing
                ' Exceptions while restoring are swallowed, and the lock is still released in
                ' Finally.
                Try
                    Acadlock = l_doc.LockDocument
                    l_doc.Database.Clayer = pLayer_saved
                    l_doc.Database.Cecolor = pEntColor_saved
                    l_doc.Database.Celweight = pEntLineWeight_saved
                    l_doc.Database.Celtype = pEntLineType_saved
                    l_doc.Database.Textstyle = pEntTextStyleID_saved
                    l_doc.Database.Dimstyle = pEntDimStyleID_saved
                    l_doc.Database.SetDimstyleData(pEntDimStyleData_saved)
                    l_doc.Database.MLeaderstyle = pEntMLeaderStyleID_saved
                Catch ex As Exception
                Finally
                    If Not Acadlock Is Nothing Then
                        Acadlock.Dispose()
                        Acadlock = Nothing
                    End If
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Builds the layer name for the run from LayerName and the current layer; the text between
        ''' '&lt;' and '&gt;' is used as a regular expression and its first capture group replaces
        ''' the bracketed part.
        ''' </summary>
        Private Function getLayerName(CurrentLayerName As String) As String
            Dim retVal As String = ""

            'möglichkeiten:
            '"0" -> "0"
            '"<1-4>" -> "1" "2" "3" "4"
            '"<1-4>-<5>" -> "1-2" "1-3" "1-4" "2-2" "2-3" "2-4"

            Dim l_layerNametemplate As String = pLayerName
            ' Both brackets must be present; a name without them is used as is, trimmed.
            If l_layerNametemplate.Contains("<") AndAlso l_layerNametemplate.Contains(">") Then

                Dim l_CurrentLayerSearchstring As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(l_layerNametemplate, 0, "<", ">", False)

                Try
                    ' E.g. with LayerName "A-<^(\w+)-.*>" and current layer "WALL-EXT", the
                    ' pattern ^(\w+)-.* matches, group 1 is "WALL", and the result is "A-WALL".
                    Dim r As Regex = New Regex(l_CurrentLayerSearchstring)
                    Dim m As Match = r.Match(CurrentLayerName)

                    Dim l_CurrentLayerName_Part As String = ""
                    If m.Success Then
                        l_CurrentLayerName_Part = m.Groups.Item(1).Value ' Success
                    Else
                        ' With no match, the whole current layer name is put in place of the
                        ' bracketed part, e.g. "A-<...>" on layer "0" gives "A-0".
                        l_CurrentLayerName_Part = CurrentLayerName
                    End If

                    retVal = l_layerNametemplate.Replace("<" & l_CurrentLayerSearchstring & ">", l_CurrentLayerName_Part)
                Catch ex As Exception
                    MessageAdd2("Fehler in Layernamenauswertung", ex, MsgTypes.ApplicationError, False, Nothing)
                    ' An invalid pattern is reported, and the brackets in the template are turned
                    ' into '_' so a usable layer name still results.
                    retVal = pLayerName.Replace("<", "_").Replace(">", "_")
                End Try

            Else
                retVal = l_layerNametemplate
            End If

            ' Trimmed so that a template that resolves to spaces only counts as empty, and the
            ' caller then leaves the layer unchanged.
            Return retVal.Trim
        End Function

        <Browsable(True), _
        DisplayName("Command"), _
        Description("Command string to be called. As replacement for <ENTER> use ';' (semicolon). in most cases the better option is to use LISP to call a command like that: (command ""_LINE"" ""0,0"" pause "" "), _
        Category("Function-Details")> _
        Public Property CommandStr As String
            Get
                ' The raw command is stored as entered; the ';' to Enter conversion and the INSERT
                ' rewrite happen only on a copy inside executeFunction.
                Return pCommandStr
            End Get
            Set(value As String)
                pCommandStr = value
            End Set
        End Property

        <Browsable(True), _
        DefaultValue(True), _
        DisplayName("Restore drawing settings after DrawFunc"), _
        Description("If activated the drawing-settings changed before the command gets fired (e.g. LAYER) will be restored to the values before the DrawFunc was started." & vbCrLf & "In case this is not activated the changes stay permanent for the next command."), _
        Category("Function-Details")> _
        Public Property CommandRestoreProperties As Boolean
            Get
                Return pCommandRestoreProperties
            End Get
            Set(value As Boolean)
                pCommandRestoreProperties = value
            End Set
        End Property


        <Browsable(True), _
        DefaultValue(""), _
        DisplayName("Layer-Name"), _
        Description("Name of the layer to create the object, if the Layer does not exist it will be created with default properties."), _
        Category("Function-Details")> _
        Public Property LayerName As String
            Get
                Return pLayerName
            End Get
            Set(value As String)

                ' An empty value is accepted and means "keep the current layer".
                If Value.Trim.Length = 0 Then
                    pLayerName = Value.Trim
                ElseIf Value.Contains("<") AndAlso Value.Contains(">") Then
                    pLayerName = Value.Trim
                ElseIf Not Value.Trim.IndexOfAny(CType(CBoxConstants.DisallowedCharForNAMES, Char())) < 0 Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MsgBox("Layername enthält nicht zulässige Zeichen (nicht zulässig: '" & CBoxConstants.DisallowedCharForNAMES & "').")
                    Else
                        MsgBox("Layername contains invalid characters (not allowed: '" & CBoxConstants.DisallowedCharForNAMES & "').")
                    End If
                Else
                    pLayerName = value.Trim
                End If
            End Set
        End Property

        <Browsable(True), XmlIgnore()> _
        <DisplayName("Ent-Color"), _
        Description("Color of the entity."), _
        Category("Function-Details"), _
        Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.AcColorConverter), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Property EntColor() As Color
            Get
                ' Converted from the stored text on each read, so the colour object is rebuilt
                ' every time the property is used.
                Return CBoxToolsCAD.CBoxTypeConverters.ColorStrToColor(pEntColorStr)
            End Get
            Set(value As Color)
                pEntColorStr = CBoxToolsCAD.CBoxTypeConverters.ColorToColorStr(value)
            End Set
        End Property

        ''' <summary>
        ''' Hidden from the property grid; this text form is the one that is serialized, while
        ''' EntColor is excluded by XmlIgnore.
        ''' </summary>
        <Browsable(False)> _
        Public Property EntColorStr As String
            Get
                Return pEntColorStr
            End Get
            Set(value As String)
                pEntColorStr = value
            End Set
        End Property


        <Browsable(True), _
        DefaultValue("byLayer"), _
        DisplayName("Ent-Linetype"), _
        Description("Name of the linetype to be used for the Entity, if the linetype does not exist in the drawing it will be created with 'byLayer'."), _
        Category("Function-Details"), _
        Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.AcLineTypeConverter), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Property EntLinetypeName() As String
            Get
                Return pEntLineTypeName
            End Get
            Set(ByVal value As String)
                ' Linetype names are checked against their own list of characters rather than the
                ' shared list used for the other names.
                Dim l_invalidMask As String = "\/|:;""'=*?<>"
                ' Setting a blank value stores an empty string, which makes the run leave the
                ' current linetype unchanged.
                If value.Trim.Length = 0 Then
                    pEntLineTypeName = value.Trim
                ElseIf Not value.Trim.IndexOfAny(CType(l_invalidMask, Char())) < 0 Then
                    MsgBox("Linetype-Name contains invalid characters (not allowed: '" & l_invalidMask & "')." & vbNewLine & "Linientyp-Name enthält ungültige Zeichen.")
                Else
                    pEntLineTypeName = value.Trim
                End If
            End Set
        End Property

        <Browsable(True), _
        DisplayName("Ent-Lineweight"), _
        Description("Entity-Lineweight to be used."), _
        Category("Function-Details"), _
        TypeConverterAttribute(GetType(CBoxToolsCAD.CBoxTypeConverters.AcLineweightConverter))> _
        Public Property EntLineweight() As LineWeight
            Get
                Return pEntLineWeight
            End Get
            Set(ByVal value As LineWeight)
                ' Stored without a check; executeFunction writes it to Celweight on every run.
                pEntLineWeight = value
            End Set
        End Property

        <Browsable(True), _
      DefaultValue(""), _
      DisplayName("DimStyle-Name"), _
      Description("Name of the dimension-style to make current before command is sent."), _
      Category("Function-Details Styles")> _
  Public Property DimStyleName As String
            Get
                Return pEntDimStyleName
            End Get
            Set(value As String)

                ' Same rule as the text and MLeader style names: empty means "leave the current
                ' style", disallowed characters raise a message box and keep the old value,
                ' anything else is stored trimmed.
                If Value.Trim.Length = 0 Then
                    pEntDimStyleName = Value.Trim
                ElseIf Not Value.Trim.IndexOfAny(CType(CBoxConstants.DisallowedCharForNAMES, Char())) < 0 Then
                    MsgBox("DimStyle-Name contains invalid characters (not allowed: '" & CBoxConstants.DisallowedCharForNAMES & "')." & vbNewLine & "Bemaßungsstil-Name enthält ungültige Zeichen.")
                Else
                    pEntDimStyleName = value.Trim
                End If
            End Set
        End Property

        <Browsable(True), _
        DefaultValue(""), _
        DisplayName("TextStyle-Name"), _
        Description("Name of the textstyle to make current before command is sent."), _
        Category("Function-Details Styles")> _
  Public Property TextStyleName As String
            Get
                Return pEntTextStyleName
            End Get
            Set(value As String)

                If Value.Trim.Length = 0 Then
                    pEntTextStyleName = Value.Trim
                ElseIf Not Value.Trim.IndexOfAny(CType(CBoxConstants.DisallowedCharForNAMES, Char())) < 0 Then
                    MsgBox("TextStyle-Name contains invalid characters (not allowed: '" & CBoxConstants.DisallowedCharForNAMES & "')." & vbNewLine & "Textstil-Name enthält ungültige Zeichen.")
                Else
                    pEntTextStyleName = value.Trim
                End If
            End Set
        End Property

        <Browsable(True), _
        DefaultValue(""), _
        DisplayName("MLeaderStyle-Name"), _
        Description("Name of the MLeader-style to make current before command is sent." & vbNewLine & "Name des Multiführungslinienstils, der aktuell zu setzen ist."), _
        Category("Function-Details Styles")> _
                Public Property MLeaderStyleName As String
            Get
                Return pEntMLeaderStyleName
            End Get
            Set(value As String)

                ' The trimmed value is what the run later looks up through the dictionary import
                ' in executeFunction.
                If Value.Trim.Length = 0 Then
                    pEntMLeaderStyleName = Value.Trim
                ElseIf Not Value.Trim.IndexOfAny(CType(CBoxConstants.DisallowedCharForNAMES, Char())) < 0 Then
                    MsgBox("MLeaderStyle-Name contains invalid characters (not allowed: '" & CBoxConstants.DisallowedCharForNAMES & "')." & vbNewLine & "Multiführungslinienstil-Name enthält ungültige Zeichen.")
                Else
                    pEntMLeaderStyleName = value.Trim
                End If
            End Set
        End Property


    End Class

' Inserts a block into model space of the current drawing as one configurable script step, with
' its settings kept in serializable properties shown in a property grid. executeFunction first
' resolves the block name into a drawing path, a block name or both, brings the definition in
' where needed, creates the target layer, and saves then switches the current layer, ATTREQ and
' ATTDIA inside one transaction. It then inserts either by sending an AutoLISP INSERT command,
' whose end is caught through the editor's quiescent-state event in CommandEndReached, or directly
' in the database with a jig and optional text-to-attribute picking. Either way resetSettings has
' to run last to restore the saved layer and system variables, which live in non-serialized fields
' shared by these methods.
Imports System.ComponentModel

Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOString

Imports TORTERIO.TORTERIOAcadConn

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput

<Serializable()>
Public Class AcScriptObjects_CADBLOCK_BlockInsert
    Inherits CBoxBase


    ''' <summary>
    ''' Layer that was current before the function switched layers; ObjectId.Null means nothing was
    ''' saved, so resetSettings leaves the current layer alone.
    ''' </summary>
    <NonSerialized()>
    Private pLayer_saved As ObjectId = ObjectId.Null
    ''' <summary>
    ''' ATTREQ value read before it was overwritten; -1 marks "not saved", which resetSettings
    ''' checks with &gt;= 0 so a failed run never writes a bogus value back.
    ''' </summary>
    <NonSerialized()>
    Private pAttReq_saved As Integer = -1
    ''' <summary>
    ''' Same -1 sentinel rule as for ATTREQ, here for ATTDIA.
    ''' </summary>
    <NonSerialized()>
    Private pAttDia_saved As Integer = -1

    Public Sub New() 'vorsichtshalber haben wir hier einen Konstruktor 'ohne Argument'
        ' parameterloser Konstruktor
    End Sub

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' German texts are chosen when the short language code starts with "DE" in any letter
            ' case, so "de" and "De" both match; every other code falls back to English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Block einfügen"
            Else
                Return "Block insert"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf & _
                        "Fügt einen Block ein, dabei kann eine DWG-Datei eingefügt werden, ein Block aus der Vorlage oder ein Block aus einer anderen DWG-Datei."
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & _
                        "Insert a block, it can insert a dwg-file, a block from the template or a block defined within another dwg-file."
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is looked up by the numeric language code, so it follows the same
            ' language choice as the texts above.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCK(LanguageCodeAsInt) ' hier immer BLOCK verwenden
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
                Return "Block einfügen"
            Else
                Return "Block insert"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The long description is built up line by line with vbCrLf separators, in German or English
    ''' by the same language test used elsewhere.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim CBoxfunctionDescriptionLong As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            CBoxfunctionDescriptionLong = "Diese Funktion fügt einen Block ein."
            CBoxfunctionDescriptionLong &= vbCrLf & "Die Quelle des Blocks kann einzufügende DWG-Datei sein, ein Block aus der CBox-Vorlage, ein Block aus dem CBox-Symbolverzeichnis oder ein Block aus einer anderen DWG-Datei."
            CBoxfunctionDescriptionLong &= vbCrLf & "Durch Eigenschaft 'Blockinsert Type NEW'=TRUE wird die Möglichkeit von ATTREQ ausgeschlossen, dafür können Texte in die Attribute übernommen werden, die der Anwender der Reihe nach selektiert (Reihenfolge bestimmt über Eigenschaft 'ATT from TEXT fill')"
        Else
            CBoxfunctionDescriptionLong = "This function inserts a block."
            CBoxfunctionDescriptionLong &= vbCrLf & "The source of the block can be a drawing to insert, can be a block from the CBox-template, a block from the CBox-symbol folder, or a block defined inside another dwg-file."
            CBoxfunctionDescriptionLong &= vbCrLf & "If the property 'Blockinsert Type NEW' set to TRUE means that ATTREQ is disabled, but the user can select text objects which are transfered into the attribute values of the new block, in the order given in property 'ATT from TEXT fill'"
        End If
        Return CBoxfunctionDescriptionLong
    End Function

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-12-06"
        End Get
    End Property

    ''' <summary>
    ''' Needs no setup; the Try block holds nothing that can throw, so the function reports success
    ''' for any path.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim FunctionSuccessful As Boolean = False
        Try

            FunctionSuccessful = True

        Catch ex As Exception

        End Try

        Return FunctionSuccessful
    End Function


    ''' <summary>
    ''' Runs in two stages: a preparation transaction that resolves and imports the block, creates
    ''' the layer and switches layer and system variables, then the actual insertion by command or
    ''' by jig. Returns False on any failure, after restoring the saved settings.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean

        Dim FunctionSuccessful As Boolean = True

        ' Resets the saved-settings fields so values from an earlier run on this instance cannot
        ' be restored by mistake.
        pLayer_saved = ObjectId.Null
        pAttReq_saved = -1
        pAttDia_saved = -1

        ' An empty or null block name stops everything before a document lock is taken;
        ' FunctionSuccessful then blocks both later stages.
        If FunctionSuccessful = True AndAlso String.IsNullOrEmpty(pBlockName) = True Then
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Blockname nicht angegeben oder ungültig, Funktion abgebrochen.", Nothing, MsgTypes.mtWarning, False, Nothing)
            Else
                MessageAdd2("Blockname not defined or invalid, function cancelled.", Nothing, MsgTypes.mtWarning, False, Nothing)
            End If
            FunctionSuccessful = False
        End If

        ' if block from other dwg is defined in path of block name with ";" as separator
        ' then we have to test if it's the correct full path and not just internal block name "??...;??....dwg".
        Dim BlockNameForError As String = pBlockName

        ' Document lock and transaction are both released in the Finally below; if Commit is never
        ' reached the transaction is rolled back, so an imported definition or a newly created
        ' layer does not stay behind after a failure.
        If FunctionSuccessful = True Then
            Dim trans As Transaction = Nothing
            Dim acadDocLock As DocumentLock = Nothing
            Try
                ' DocmentLock + Transaction zum Editieren durchführen
                acadDocLock = AcadDoc.LockDocument()
                trans = AcadDoc.Database.TransactionManager.StartTransaction()

                ' The result is read below as "path;name": the part before ";" is a drawing file,
                ' the part after it a block name, and which parts are filled decides how the block
                ' gets into the drawing.
                Dim blockPath As String = CBoxToolsCAD.findBlockByName(pBlockName, True, True, pBlockSourceDwgFile)
                If String.IsNullOrEmpty(blockPath) = True Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Block mit diesem Namen nicht gefunden, Funktion abgebrochen.", Nothing, MsgTypes.mtWarning, False, Nothing)
                    Else
                        MessageAdd2("Block with that name not found, function cancelled.", Nothing, MsgTypes.mtWarning, False, Nothing)
                    End If
                    FunctionSuccessful = False
                Else
                    If blockPath.Length > 0 Then
                        Dim blockPathSplit() As String = blockPath.Split(";"c)
                        ' Both parts empty, e.g. ";", counts as not found just like an empty
                        ' result.
                        If blockPathSplit(0).Length = 0 AndAlso blockPathSplit(1).Length = 0 Then
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                MessageAdd2("Block mit diesem Namen nicht gefunden, Funktion abgebrochen.", Nothing, MsgTypes.mtWarning, False, Nothing)
                            Else
                                MessageAdd2("Block with that name not found, function cancelled.", Nothing, MsgTypes.mtWarning, False, Nothing)
                            End If
                            FunctionSuccessful = False
                        ElseIf blockPathSplit(0).Length > 0 AndAlso blockPathSplit(1).Length = 0 Then
                            ' Backslashes become forward slashes because this name is later
                            ' written into an AutoLISP string, where a backslash starts an escape
                            ' sequence.
                            BlockNameForError = blockPathSplit(0).Replace("\", "/")
                            Dim acadDocLock_Import As DocumentLock = Nothing
                            Try
                                acadDocLock_Import = AcadDoc.LockDocument()
                                Dim modelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(trans, AcadDoc.Database, OpenMode.ForWrite)
                                Dim pt3dZero As Point3d = Point3d.Origin
                                Dim scale3dOne As Scale3d = New Scale3d(1.0, 1.0, 1.0)
                                ' A throwaway reference at the origin with scale 1 and no rotation
                                ' checks that the file can be brought in as a block; it is erased
                                ' right away, and the path itself remains the name used for the
                                ' real insertion.
                                Dim tmpBlockRefId As ObjectId = TORTERIOAcTools.BlockRefInsert(trans, modelSpace, BlockNameForError, pt3dZero, AcadDoc.Database.Clayer, scale3dOne, 0.0, True, MsgTypes.mtWarning)
                                If tmpBlockRefId.IsValid = True AndAlso tmpBlockRefId.IsErased = False Then
                                    trans.GetObject(tmpBlockRefId, OpenMode.ForWrite).Erase()
                                Else
                                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        MessageAdd2("Block '" & BlockNameForError & "' nicht importierbar, Funktion abgebrochen.", Nothing, MsgTypes.mtWarning, False, Nothing)
                                    Else
                                        MessageAdd2("Block '" & BlockNameForError & "'  could not be imported, function cancelled.", Nothing, MsgTypes.mtWarning, False, Nothing)
                                    End If
                                    FunctionSuccessful = False
                                End If
                            Catch ex As Exception
                                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    MessageAdd2("Block '" & BlockNameForError & "' nicht importierbar, Funktion abgebrochen.", ex, MsgTypes.mtWarning, False, Nothing)
                                Else
                                    MessageAdd2("Block '" & BlockNameForError & "' could not be imported, function cancelled.", ex, MsgTypes.mtWarning, False, Nothing)
                                End If
                                FunctionSuccessful = False
                            Finally
                                If acadDocLock_Import IsNot Nothing Then acadDocLock_Import.Dispose() : acadDocLock_Import = Nothing
                            End Try
                        ElseIf blockPathSplit(0).Length = 0 AndAlso blockPathSplit(1).Length > 0 Then
                            BlockNameForError = blockPathSplit(1)
                        ElseIf blockPathSplit(0).Length > 0 AndAlso blockPathSplit(1).Length > 0 Then
                            Dim acadDocLock_import As DocumentLock = Nothing
                            Try
                                acadDocLock_import = AcadDoc.LockDocument()
                                ' The transfer writes straight into AcadDoc.Database, so on
                                ' success only the block name is needed for the insertion.
                                If CBoxToolsCAD.transferObjectFromTemplateDWG(blockPathSplit(1), GetType(BlockTableRecord).Name, AcadDoc.Database, MsgTypes.mtWarning, blockPathSplit(0)) = True Then
                                    BlockNameForError = blockPathSplit(1)
                                Else
                                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        MessageAdd2("Block von Quelldatei nicht importierbar, Funktion abgebrochen.", Nothing, MsgTypes.mtWarning, False, Nothing)
                                    Else
                                        MessageAdd2("Block could not be transferred from source drawing, function cancelled.", Nothing, MsgTypes.mtWarning, False, Nothing)
                                    End If
                                    FunctionSuccessful = False
                                End If
                            Catch ex As Exception
                                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    MessageAdd2("Block von Quelldatei nicht importierbar, Funktion abgebrochen.", ex, MsgTypes.mtWarning, False, Nothing)
                                Else
                                    MessageAdd2("Block could not be transferred from source drawing, function cancelled.", ex, MsgTypes.mtWarning, False, Nothing)
                                End If
                                FunctionSuccessful = False
                            Finally
                                If acadDocLock_import IsNot Nothing Then acadDocLock_import.Dispose() : acadDocLock_import = Nothing
                            End Try
                        End If
                    End If
                End If

                ' Saved this early so resetSettings has the right layer even if layer creation
                ' fails below.
                pLayer_saved = AcadDoc.Database.Clayer
                Dim FunctionLayerId As ObjectId = pLayer_saved
                ' A blank or whitespace-only layer property keeps the current layer as target.
                If FunctionSuccessful = True AndAlso String.IsNullOrEmpty(pDestBlkLayer.Trim) = False Then
                    ' The layer is made in the open transaction, so it only persists once Commit
                    ' below runs.
                    FunctionLayerId = CBoxToolsCAD.createLayer(trans, AcadDoc.Database, pDestBlkLayer, False)
                    If FunctionLayerId.IsValid = False Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            MessageAdd2("Layer konnte nicht erstellt werden, aktueller Layer wird verwendet, Funktion abgebrochen.", Nothing, MsgTypes.mtWarning, False, Nothing)
                        Else
                            MessageAdd2("Layer could not be created, current layer will be used instead, function cancelled.", Nothing, MsgTypes.mtWarning, False, Nothing)
                        End If
                        FunctionSuccessful = False
                    End If
                End If

                ' current Layer 
                If FunctionSuccessful = True Then
                    ' den aktuell aktiven Layer & ATTREQ & ATTDIA immer zwischenspeichern
                    pLayer_saved = AcadDoc.Database.Clayer
                    ' The system variables are read only now, after all checks passed; on any
                    ' earlier failure the -1 sentinels stay and resetSettings leaves ATTREQ and
                    ' ATTDIA untouched.
                    pAttReq_saved = Core.Application.GetSystemVariable("ATTREQ")
                    pAttDia_saved = Core.Application.GetSystemVariable("ATTDIA")

                    ' Switching the current layer is how the target layer reaches the insertion:
                    ' both the INSERT command and BlockRefInsert use the current layer.
                    AcadDoc.Database.Clayer = FunctionLayerId
                    ' INSERT reads ATTREQ and ATTDIA while it runs, so they have to be set before
                    ' the command is sent; they stay changed until resetSettings runs.
                    Core.Application.SetSystemVariable("ATTREQ", IIf(pAttReq = True, 1, 0))
                    Core.Application.SetSystemVariable("ATTDIA", IIf(pAttDia = True, 1, 0))

                    ' Commits imported definitions and the new layer so the insertion stage, which
                    ' uses its own transaction or a command, can see them.
                    trans.Commit()

                    FunctionSuccessful = True
                End If
            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler bei Erstellung der Blockdefinition/Blockeinfügung.", ex, MsgTypes.mtWarning, False, Nothing)
                Else
                    MessageAdd2("Error creating blockdefinítion/inserting block.", ex, MsgTypes.mtWarning, False, Nothing)
                End If
                FunctionSuccessful = False

            Finally
                ' Disposing an uncommitted transaction aborts it, which undoes this stage's
                ' database changes after an exception.
                If trans IsNot Nothing Then trans.Dispose() : trans = Nothing
                If acadDocLock IsNot Nothing Then acadDocLock.Dispose()
            End Try

        End If

        ' Hier jetzt die wirkliche Einfügung (Ausführung)

        If FunctionSuccessful = True Then
            ' False selects the INSERT command path, which supports ATTREQ prompts; True selects
            ' the database-and-jig path with text picking.
            If Me.pBlockInsertionTypeNEW = False Then
                Try

                    Dim SendComString As String = ""

                    SendComString = "" ' zu Beginn leeren
                    ' The leading underscore makes AutoCAD take the English command and option
                    ' names in any language version. No insertion point is given, so INSERT asks
                    ' the user for it.
                    SendComString &= "(command ""_INSERT"" "
                    SendComString &= " """ & BlockNameForError & """ "
                    ' Requested: nothing is added, so INSERT asks the user for the rotation.
                    If Me.pRotationRequest = True Then
                    Else

                        ' The angle is turned from degrees to radians, ANGBASE is added, ANGTOS
                        ' formats it in the current angle units with 2 decimals, and ATOF makes a
                        ' number again. Example with ANGBASE 0 and decimal degrees: 45 becomes
                        ' 0.785398..., then "45.00", then 45. The comma-to-dot swap keeps the
                        ' decimal separator valid for AutoLISP under cultures that write a comma.
                        SendComString &= " ""_ROTAT"" (ATOF (ANGTOS (+ " & (Me.pRotation / 180 * Math.PI).ToString.Replace(",", ".") & "(getvar ""ANGBASE"")) (getvar ""AUNITS"") 2 )) "
                    End If
                    ' Requested: no option is added, so INSERT prompts for the scale itself.
                    If Me.pScaleRequest = True Then
                    Else

                        ' Example: a scale of 2.5 under a German culture prints "2,5" and is sent
                        ' as "2.5".
                        SendComString &= " ""_SCALE"" " & Me.pScale.ToString.Replace(",", ".") & " "
                    End If
                    SendComString &= ")"

                    ' direkt an acad senden

                    If SendComString.EndsWith(vbCr) = False Then SendComString = SendComString & vbCr

                    ' Event-Handler für angezeigte Attribute registrieren
                    addEventHandler() ' muss danach auch wieder weggenommen werden

                    'Hole den letzten gezeichneten Block
                    pEntLastID = TORTERIOAcSelect.getEntLast

                    ' The command only runs after this method returns, so the quiescent handler
                    ' and pEntLastID are set up beforehand; settings are restored in
                    ' CommandEndReached, not here.
                    TORTERIOAcConn.AcSendCommand(SendComString)

                    FunctionSuccessful = True


                Catch ex As Exception
                    ' The handler is removed on failure because no command will be running to end
                    ' and trigger it.
                    MessageAdd2("Error occured during 'executeFunction' / Fehler bei der Durchführung von 'executeFunction'", ex, MsgTypes.mtWarning, False, Nothing)
                    removeEventHandler()
                    FunctionSuccessful = False
                Finally

                End Try

            Else

                'NEUES VERFAHREN
                Dim trans As Transaction = Nothing
                Dim acadDocLock As DocumentLock = Nothing

                Try
                    ' DocmentLock + Transaction zum Editieren durchführen
                    acadDocLock = AcadDoc.LockDocument()
                    trans = AcadDoc.Database.TransactionManager.StartTransaction()

                    Dim modelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(trans, AcadDoc.Database, OpenMode.ForWrite)
                    Dim pt3dZero As Point3d = Point3d.Origin
                    Dim scale3dOne As Scale3d = New Scale3d(1.0, 1.0, 1.0)
                    ' RotationAddValue is in degrees; example 90 gives 1.5708 radians.
                    Dim dblRotAdd As Double = Me.pRotationAddValue * Math.PI / 180
                    ' Inserted at the origin on the current layer, which is the target layer
                    ' set earlier, with RotationAddValue already applied, and Rotation and Scale
                    ' where they are not requested. The jig then moves it to where the user wants it.
                    Dim blockRefId As ObjectId = TORTERIOAcTools.BlockRefInsert(trans, modelSpace, BlockNameForError, pt3dZero, AcadDoc.Database.Clayer, If(Me.pScaleRequest, scale3dOne, New Scale3d(Me.pScale)), dblRotAdd + If(Me.pRotationRequest, 0.0, Me.pRotation * Math.PI / 180), True, MsgTypes.mtWarning)

                    ' Opened for write because the jig transforms this reference and attributes
                    ' may be changed below.
                    Dim blockRef As BlockReference = trans.GetObject(blockRefId, OpenMode.ForWrite)

                    ' The jig starts at the origin, where the reference was placed, and asks for
                    ' rotation or scale only where the matching request flags are True.
                    Dim blockJig As TORTERIOAcJig.MovRotScaleJig = New TORTERIOAcJig.MovRotScaleJig(pt3dZero, Me.pRotationRequest, Me.pScaleRequest)
                    blockJig.addEntity(blockRef)
                    ' The reference already carries the target layer, so the previous current
                    ' layer can be restored at once, before the user starts dragging.
                    AcadDoc.Database.Clayer = pLayer_saved

                    ' Jig is True only when the user completes the placement; transformEntities
                    ' then applies the chosen point, rotation and scale to the reference.
                    If blockJig.Jig Then
                        blockJig.transformEntities()

                        ' Clearing happens before text picking, so attributes filled from selected
                        ' texts below keep their new values.
                        If Me.pAttValuesClear Then
                            If blockRef IsNot Nothing Then
                                ' ATTREQ wenn aktiv dann steht dieser Wert auch bereits geleert sein, so dass eine Abfrage entfallen kann
                                If Me.pAttValuesClear = True AndAlso pAttReq = False AndAlso blockRef.AttributeCollection IsNot Nothing Then
                                    ' Only attributes with non-blank text are upgraded to write,
                                    ' so untouched ones stay open for read.
                                    For Each attId As ObjectId In blockRef.AttributeCollection
                                        Dim attRef As AttributeReference = trans.GetObject(attId, OpenMode.ForRead)
                                        If String.IsNullOrWhiteSpace(attRef.TextString) = False Then
                                            attRef.UpgradeOpen()
                                            attRef.TextString = ""
                                        End If
                                    Next
                                End If

                            End If
                        End If

                        ' Each listed attribute name prompts once, in list order, for a text to
                        ' copy into it.
                        If String.IsNullOrEmpty(Me.pAttFromTextList) = False Then
                            ' The list is upper-cased and ";" is treated the same as ",". Example:
                            ' "nr;name" becomes "NR" and "NAME".
                            Dim attribs() As String = Me.pAttFromTextList.Trim.ToUpper.Replace(";", ",").Split(","c)

                            Dim stopByUser As Boolean = False
                            For Each attrib As String In attribs
                                ' Empty entries, e.g. from "NR;;NAME", are skipped without a
                                ' prompt.
                                If String.IsNullOrWhiteSpace(attrib) = False Then
                                    Dim attrPrompt As PromptNestedEntityOptions = New PromptNestedEntityOptions(vbCrLf & "Select Text for Attribute '" & attrib & "': ")
                                    ' AllowNone lets the user press Enter to skip one attribute,
                                    ' which gives PromptStatus.None.
                                    attrPrompt.AllowNone = True

                                    Dim repeatSelect As Boolean = True
                                    ' The prompt repeats for the same attribute until it gets a
                                    ' pick, Enter or Cancel; any other prompt status falls through
                                    ' the test below and asks again.
                                    While repeatSelect = True
                                        ' GetNestedEntity also reaches texts and attributes inside
                                        ' other blocks, not only top-level objects.
                                        Dim selResult_attrSel As PromptNestedEntityResult = AcadDoc.Editor.GetNestedEntity(attrPrompt)

                                        If selResult_attrSel IsNot Nothing AndAlso _
                                        (Not (selResult_attrSel.Status <> PromptStatus.None AndAlso selResult_attrSel.Status <> PromptStatus.OK) OrElse _
                                        selResult_attrSel.Status = PromptStatus.Cancel) Then

                                            If selResult_attrSel.Status = PromptStatus.OK Then
                                                Dim dbObj As DBObject = trans.GetObject(selResult_attrSel.ObjectId, OpenMode.ForRead)

                                                Dim attrVal As String = ""

                                                ' Types are compared by name; a picked object of any
                                                ' other type leaves attrVal empty, so the attribute
                                                ' is set to an empty string.
                                                Select Case dbObj.GetType.Name
                                                    Case GetType(MText).Name
                                                        ' MText.Text yields the text without its formatting
                                                        ' codes.
                                                        attrVal = CType(dbObj, MText).Text
                                                    Case GetType(DBText).Name
                                                        attrVal = CType(dbObj, DBText).TextString
                                                    Case GetType(AttributeReference).Name
                                                        attrVal = CType(dbObj, AttributeReference).TextString
                                                End Select

                                                TORTERIOAcTools.BlockRefSetAttValue(trans, blockRef.AttributeCollection, attrib, attrVal, False, True)
                                                ' exit repeat
                                                Exit While
                                            ElseIf selResult_attrSel.Status = PromptStatus.None Then
                                                ' exit repeat
                                                Exit While
                                            ElseIf selResult_attrSel.Status = PromptStatus.Cancel Then
                                                ' exit both loops!
                                                stopByUser = True
                                                ' Cancel ends this loop, and stopByUser then ends
                                                ' the attribute loop too; values picked so far still
                                                ' go in with the Commit below.
                                                Exit While
                                            Else
                                                TORTERIOAcConn.AcSendMessage("Not a valid object type.", True, False, True)
                                            End If
                                        End If
                                    End While

                                End If
                                ' Leaves the remaining attribute names unprompted after a Cancel.
                                If stopByUser = True Then Exit For
                            Next
                        End If

                        ' Commit keeps the reference and all attribute changes; without it they
                        ' would vanish when the transaction is disposed.
                        trans.Commit()

                        trans.Dispose()
                    Else
                        ' Placement was cancelled, so the reference is erased, and since the
                        ' transaction is never committed its disposal in Finally discards the
                        ' insertion anyway.
                        blockRef.Erase()
                    End If

                Catch ex As Exception
                    ' Because FunctionSuccessful turns False, the closing resetSettings still
                    ' restores layer and system variables.
                    MessageAdd2("Error occured during 'executeFunction' / Fehler bei der Durchführung von 'executeFunction'", ex, MsgTypes.mtWarning, False, Nothing)
                    FunctionSuccessful = False
                Finally
                    If trans IsNot Nothing Then trans.Dispose() : trans = Nothing
                    If acadDocLock IsNot Nothing Then acadDocLock.Dispose() : acadDocLock = Nothing
                End Try
            End If
        End If

        ' The new path has no handler, so the layer, ATTREQ and ATTDIA go back here after it too.
        If FunctionSuccessful = False OrElse Me.pBlockInsertionTypeNEW = True Then resetSettings()
        ' On the command path with success, the saved settings stay active until CommandEndReached
        ' restores them after INSERT finishes.
        Return FunctionSuccessful

    End Function

    ''' <summary>
    ''' The flag keeps the handler from being attached twice, which would run CommandEndReached
    ''' twice for one command.
    ''' </summary>
    Private Sub addEventHandler()
        If pEventHandlerActive = False Then
            AddHandler TORTERIOAcConn.AcadDocument_Current.Editor.EnteringQuiescentState, AddressOf CommandEndReached
            pEventHandlerActive = True
        End If
    End Sub

    ''' <summary>
    ''' Removing only when attached keeps the flag and the event subscription in step.
    ''' </summary>
    Private Sub removeEventHandler()
        If pEventHandlerActive = True Then
            RemoveHandler TORTERIOAcConn.AcadDocument_Current.Editor.EnteringQuiescentState, AddressOf CommandEndReached
            pEventHandlerActive = False
        End If
    End Sub

    ''' <summary>
    ''' Clear Attributes if wished.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CommandEndReached(ByVal sender As Object, ByVal e As EventArgs)
        ' Debug.Print only writes output in debug builds.
        Debug.Print("QuiescentReached. " & sender.GetType.Name & " / " & e.GetType.Name)
        ' Detaching first makes this a one-shot reaction to the end of the INSERT command started
        ' in executeFunction.
        removeEventHandler()

        ' Post-processing runs only if attributes need clearing or an extra rotation is set;
        ' resetSettings at the end runs in every case.
        If Me.pAttValuesClear = True OrElse Me.pRotationAddValue <> 0.0 Then
            Dim acadDoc As Document = TORTERIOAcConn.AcadDocument_Current
            Dim acadDocLock As DocumentLock = Nothing
            Dim trans As Transaction = Nothing
            Try
                ' DocmentLock + Transaction zum Editieren durchführen
                acadDocLock = acadDoc.LockDocument()
                trans = acadDoc.Database.TransactionManager.StartTransaction()

                'Hole den letzten gezeichneten Block
                Dim lastblockrefid As ObjectId = TORTERIOAcSelect.getEntLast
                ' The last entity is compared with the one captured before the command; if INSERT
                ' was cancelled and made nothing, both match and nothing is changed.
                If lastblockrefid.IsValid = True AndAlso pEntLastID <> lastblockrefid Then
                    ' TryCast yields Nothing when the last entity is not a block reference, which
                    ' skips the edits.
                    Dim lastblockref As BlockReference = TryCast(trans.GetObject(lastblockrefid, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), BlockReference)
                    If lastblockref IsNot Nothing Then
                        ' ATTREQ wenn aktiv dann steht dieser Wert auch bereits geleert sein, so dass eine Abfrage entfallen kann
                        If Me.pAttValuesClear = True AndAlso pAttReq = False AndAlso lastblockref.AttributeCollection IsNot Nothing Then
                            For Each attId As ObjectId In lastblockref.AttributeCollection
                                Dim attRef As AttributeReference = trans.GetObject(attId, OpenMode.ForRead)
                                If String.IsNullOrWhiteSpace(attRef.TextString) = False Then
                                    attRef.UpgradeOpen()
                                    attRef.TextString = ""
                                End If
                            Next
                        End If

                        'Rotation auf den Rest schlagen
                        If Me.pRotationAddValue <> 0.0 Then
                            lastblockref.UpgradeOpen()
                            ' The extra degrees are turned into radians and added to the rotation
                            ' INSERT produced; example: rotation 0.5 plus 90 gives 0.5 + 1.5708 =
                            ' 2.0708.
                            TORTERIOAcTools.BlockRefRotation(trans, lastblockref, lastblockref.Rotation + Me.pRotationAddValue / 180 * Math.PI)
                        End If

                    End If
                End If


                ' Without this Commit, the cleared attributes and extra rotation would be dropped
                ' when the transaction is disposed.
                trans.Commit()

            Catch ex As Exception

            Finally
                If trans IsNot Nothing Then trans.Dispose() : trans = Nothing
                If acadDocLock IsNot Nothing Then acadDocLock.Dispose() : acadDocLock = Nothing
            End Try


        End If

        ' Runs even if the edits above threw, since exceptions there are swallowed, so the user's
        ' layer and system variables always return.
        resetSettings()
    End Sub

    ''' <summary>
    ''' Writes back only what was saved: a valid layer id and non-negative ATTREQ/ATTDIA values; the
    ''' sentinels from executeFunction mean "leave as is". Needs only a document lock, since Clayer
    ''' and system variables are set directly, not through a transaction.
    ''' </summary>
    Private Sub resetSettings()
        Dim acadDoc As Document = TORTERIOAcConn.AcadDocument_Current
        Dim acadDocLock As DocumentLock = Nothing

        Try
            ' DocmentLock zum Editieren durchführen
            acadDocLock = acadDoc.LockDocument()

            If pLayer_saved.IsValid = True Then
                acadDoc.Database.Clayer = pLayer_saved
            End If
            If pAttReq_saved >= 0 Then Core.Application.SetSystemVariable("ATTREQ", pAttReq_saved)
            If pAttDia_saved >= 0 Then Core.Application.SetSystemVariable("ATTDIA", pAttDia_saved)


        Catch ex As Exception

        Finally
            If acadDocLock IsNot Nothing Then acadDocLock.Dispose() : acadDocLock = Nothing
        End Try

    End Sub


#Region "Lokale Betriebsdaten"
    ' persistente Daten werden als Property bereitgestellt (damit aufrufbar) 
    ' persistente Betriebsdaten auch zurück/wiederherstellbar (Serialisierung)
    ' nicht persistente Betriebsdaten werden über altbekannte Private Variable angegeben

    Private Shared pEntLastID As ObjectId = ObjectId.Null
    ''' <summary>
    ''' Tracks whether CommandEndReached is subscribed for this instance, so add and remove stay
    ''' paired.
    ''' </summary>
    Private pEventHandlerActive As Boolean = False

    <System.ComponentModel.Browsable(True),
    DisplayName("Blockname"),
    Description("Name of the block to insert, if it's a dwg-file then full path (incl. folder & extension)" & vbCrLf & _
                "Blockname des einzufügenden Blocks, wenn eine DWG-Datei einzufügen ist, dann bitte vollständingen Dateinamen angeben (incl. Verzeichnis & Extension)."),
    Category("Function-Details"),
    System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_DWG_OPEN), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property BlockName() As String
        Get
            ' Passed to the block lookup together with BlockSourceDwgFile; can be a block name or
            ' a full drawing path.
            Return pBlockName
        End Get
        Set(ByVal Value As String)
            pBlockName = Value
        End Set
    End Property
    Dim pBlockName As String = ""

    <System.ComponentModel.Browsable(True),
    DisplayName("Block-Sourcedrawing"),
    Description("If a block has to be inserted from another dwg-file (block definition is stored w, then this is the full name of the dwg-file (incl. folder & extension)" & vbCrLf & _
                "Wenn ein Block aus einer anderen DWG herauszuholen ist, dann ist dies der volle Name der DWG-Datei (incl. Verzeichnis & Extension)."),
    Category("Function-Details"),
    System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_DWG_OPEN), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property BlockSourceDwgFile() As String
        Get
            Return pBlockSourceDwgFile
        End Get
        Set(ByVal Value As String)
            pBlockSourceDwgFile = Value
        End Set
    End Property
    Dim pBlockSourceDwgFile As String = ""

    <System.ComponentModel.Browsable(True),
    DisplayName("Block-Layer"),
    Description("Layer to insert block (if empty the current layer will be used). " & vbCrLf & _
                "Layer auf welchem der Block einzufügen wäre (wenn leer, dann wird der aktuelle Layer verwendet)."),
    Category("Function-Details")>
    Public Property DestBlkLayer() As String
        Get
            Return pDestBlkLayer
        End Get
        Set(ByVal Value As String)
            ' Null or empty clears the layer, which means the current layer is used.
            If String.IsNullOrEmpty(Value) = True Then
                pDestBlkLayer = "" ' leer ok
            ElseIf Value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Layername enthält ungültige Zeichen (unzulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                Else
                    MsgBox("Layername contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                End If
            Else
                pDestBlkLayer = Value.Trim
            End If

        End Set
    End Property
    Dim pDestBlkLayer As String = ""

    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue(0),
    DisplayName("Rotation"),
    Description("Rotation to be used (base = 90°)." & vbCrLf & _
                "Drehung für die Einfügung (basierend auf 90°)."),
    Category("Function-Details")>
    Public Property Rotation() As Double
        Get
            ' Degrees; used only when RotationRequest is False, on both insertion paths.
            Return pRotation
        End Get
        Set(ByVal Value As Double)
            pRotation = Value
        End Set
    End Property
    Dim pRotation As Double = 0.0

    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue(True),
    DisplayName("Rotation request"),
    Description("Rotation should be requested while insertion (ignore above value)." & vbCrLf & _
                "Rotation bei der Einfügung abfragen (obigen Wert ignorieren)."),
    Category("Function-Details")>
    Public Property RotationRequest() As Boolean
        Get
            ' True lets the user give the rotation at insert time and ignores Rotation.
            Return pRotationRequest
        End Get
        Set(ByVal Value As Boolean)
            pRotationRequest = Value
        End Set
    End Property
    Dim pRotationRequest As Boolean = True

    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue(0),
    DisplayName("Rotation Add-Value"),
    Description("Rotation of block will be added by this value (based = 90°)." & vbCrLf & _
                "Drehung für die Einfügung wird um diesen Wert ergänzt (basierend auf 90°)."),
    Category("Function-Details")>
    Public Property RotationAddValue() As Double
        Get
            ' Degrees added on top of the final rotation: by CommandEndReached on the command
            ' path, or folded into the start angle on the jig path.
            Return pRotationAddValue
        End Get
        Set(ByVal Value As Double)
            pRotationAddValue = Value
        End Set
    End Property
    Dim pRotationAddValue As Double = 0.0

    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue(1),
    DisplayName("Scale"),
    Description("Scaling to be used." & vbCrLf & _
                "Skalierung für die Einfügung."),
    Category("Function-Details")>
    Public Property Scale() As Double
        Get
            Return pScale
        End Get
        Set(ByVal Value As Double)
            ' Zero or negative values are rejected with a message, and the previous scale stays,
            ' so pScale is always above 0.
            If Value <= 0.0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert 'Scale' muss > 0.0 sein.")
                Else
                    MsgBox("Value for 'Scale' has to be > 0.0.")
                End If
            Else
                pScale = Value
            End If
        End Set
    End Property
    Dim pScale As Double = 1.0

    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue(True),
    DisplayName("Scale request"),
    Description("Scale should be requested while insertion (ignore above value)." & vbCrLf & _
                "Rotation bei der Einfügung abfragen (obigen Wert ignorieren)."),
    Category("Function-Details")>
    Public Property ScaleRequest() As Boolean
        Get
            ' True leaves the scale to the user and ignores Scale; the jig path then starts at
            ' scale 1.
            Return pScaleRequest
        End Get
        Set(ByVal Value As Boolean)
            pScaleRequest = Value
        End Set
    End Property
    Dim pScaleRequest As Boolean = True

    <System.ComponentModel.Browsable(True),
    DisplayName("ATTREQ"),
    Description("Attributes request (if block contains attributes)." & vbCrLf & _
                "Attribute abfragen (wenn der Block über Attribute verfügt)."),
    Category("Function-Details")>
    Public Property AttReq() As Boolean
        Get
            ' Sets the ATTREQ system variable during insertion and, when False, allows
            ' AttValuesClear to take effect.
            Return pAttReq
        End Get
        Set(ByVal Value As Boolean)
            pAttReq = Value
        End Set
    End Property
    Dim pAttReq As Boolean = True

    <System.ComponentModel.Browsable(True),
    DisplayName("ATTDIA"),
    Description("Attribute Dialog to be activated (if block contains attributes and ATTREQ is active)." & vbCrLf & _
                "Attributdialog zeigen (wenn der Block Attribute hat und ATTREQ aktiv)."),
    Category("Function-Details")>
    Public Property AttDia() As Boolean
        Get
            ' Sets ATTDIA during insertion, which decides between dialog and command-line
            ' attribute prompts.
            Return pAttDia
        End Get
        Set(ByVal Value As Boolean)
            pAttDia = Value
        End Set
    End Property
    Dim pAttDia As Boolean = True

    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue(False),
    DisplayName("ATT Values clear"),
    Description("Attribute predefined values should be cleared (only executed if ATTREQ is set to false)." & vbCrLf & _
                "Attributwerte, die vordefiniert sind, sollten geleert werden (nur wenn ATTREQ auf False gestellt ist)."),
    Category("Function-Details")>
    Public Property AttValuesClear() As Boolean
        Get
            ' Only acts when AttReq is False; both insertion paths check that.
            Return pAttValuesClear
        End Get
        Set(ByVal Value As Boolean)
            pAttValuesClear = Value
        End Set
    End Property
    Dim pAttValuesClear As Boolean = False

    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue(False),
    DisplayName("Blockinsert Type NEW"),
    Description("Block insertion done by newer type, ATTREQ does not work, but Text selection to fill Attributes possible." & vbCrLf & _
                "Alternativer Weg um Block einzufügen, ATTREQ funktioniert hier nicht, aber Texte können selektiert werden und Attriute werden mit diesem befüllt."),
    Category("Function-Details (2)")>
    Public Property BlockInsertionTypeNew() As Boolean
        Get
            ' Chooses between the INSERT command path (False) and the database-and-jig path (True)
            ' in executeFunction.
            Return pBlockInsertionTypeNEW
        End Get
        Set(ByVal Value As Boolean)
            pBlockInsertionTypeNEW = Value
        End Set
    End Property
    Dim pBlockInsertionTypeNEW As Boolean = False

    <System.ComponentModel.Browsable(True),
    DisplayName("ATT from TEXT fill"),
    Description("List of Attribute names (seperated by ';') to be filled with text objects selected by user in this order. " & vbCrLf & _
                "Liste der Attributsnamen (mit ';' getrennt) in welcher Texte (vom Anwender in dieser Reihenfolge selektiert) übernommen werden."),
    Category("Function-Details (2)")>
    Public Property AttFromTextList() As String
        Get
            Return pAttFromTextList
        End Get
        Set(ByVal Value As String)
            ' Null is stored as "", so the list is never Nothing when it is trimmed and split.
            If String.IsNullOrEmpty(Value) = True Then
                pAttFromTextList = ""
            Else
                pAttFromTextList = Value
            End If
        End Set
    End Property
    Dim pAttFromTextList As String = ""


#End Region


End Class

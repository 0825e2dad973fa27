' Two script commands for the CBoxBase framework work on AutoCAD drawings. The first copies a
' block definition under a new name, drops listed attribute definitions and adds attribute
' definitions taken from the model space of a template DWG. The second lists the nesting of block
' references inside a block reference the user picks. Each class gives German or English captions
' based on LanguageCodeShort, takes its settings through browsable properties, and does its work
' in executeFunction, which returns True on success and posts problems through the messaging
' helpers. The copy command writes the new definition in one transaction, commits it, and only
' then clones template attributes into it from a separately read database; the list command only
' reads and builds its text recursively in getSubItems.
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports acApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports acDb = Autodesk.AutoCAD.DatabaseServices.DBObject

Imports TORTERIOAcTools = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIOAcConn = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn

#Region "Script: Blockdefition copy"
''' <summary>
''' Serializable, so an instance together with its four private setting fields can be serialized;
''' the captions below each pair a German text with an English fallback.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_BlockDefCopy
    Inherits CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' The uppercase prefix test means "de", "De" or "DE-AT" all give the German text;
            ' every other language code, including an empty one, gives English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Blockdefinition kopieren (und Attribute ausschließen oder hinzufügen)"
            Else
                Return "Copy block-definition (option to add or remove attributes in the copy)"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "Blockdefinition kopieren. Der neuen Blockdefinition neue Attribute hinzufügen oder aus der neuen Blockdefinition bestehende Attribute entfernen."
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Copy block-definition. Then add new attributes to the copy, or remove attributes from that new block-definition."
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group caption comes from the shared constant table indexed by LanguageCodeAsInt,
            ' so both commands in this file fall under the same block group.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCK(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Blockdefinition kopieren (und Attribute ausschließen oder hinzufügen)"
            Else
                Return "Copy block-definition (option to add or remove attributes in the copy)"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Lines are joined with vbNewLine; the German and English texts describe the same rules that
    ''' executeFunction applies to deleted and imported attributes.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim RetStr As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            RetStr = "Diese Funktion kopiert eine Blockdefinition."
            RetStr &= vbNewLine & "Dieser Kopie können neue Attribute hinzugfügt werden oder Attribute gelöscht werden."
            RetStr &= vbNewLine
            RetStr &= vbNewLine & "Die auszuschließenden Attribute können mit ';' getrennt hintereinander angegeben werden"
            RetStr &= vbNewLine & "Die Attribute, die hinzuzufügen sind, werden durch eine externe DWG-Datei definiert, alle Attribute, die im"
            RetStr &= vbNewLine & "Modellbereich dieser externen DWG-Datei vorhanden sind, werden exakt mit diesen Eigenschaften hinzugefügt."
            RetStr &= vbNewLine & "Attribute, die bereits in der Block-Kopie existieren, werden nicht von der Vorlagen-DWG importiert,"
            RetStr &= vbNewLine & "würde das gewünscht, dann müsste das Attribut zuvor vom Kopieren ausgeschlossen werden (siehe Liste 'Attributes to delete')"
        Else
            RetStr = "This function creates a copy of an existing block-definition."
            RetStr &= vbNewLine & "To the newly created block you can add new attributes or remove some of the existing ones."
            RetStr &= vbNewLine
            RetStr &= vbNewLine & "Attributes to be deleted can be defined by separating the attribute-names by ';'"
            RetStr &= vbNewLine & "Attributes to be added have to be defined in a separate/external DWG-file, all attribute-definitions, defined"
            RetStr &= vbNewLine & "in the modelspace of that external DWG-file will be imported (with all it's settings like layer, textstyle, position, ...)"
            RetStr &= vbNewLine & "Only attributes will be imported which do not already exist in the copied block-definition. If replacing should be done"
            RetStr &= vbNewLine & "please use the option to first delete the attribute (see option 'Attributes to delete'), then importing can be done."
        End If
        Return RetStr
    End Function

    ''' <summary>
    ''' Needs no setup: the Path argument is not read and the result is always True.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim RetBool As Boolean = False
        Try
            RetBool = True
        Catch ex As Exception

        End Try
        Return RetBool
    End Function

    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean

        ' RetBool doubles as the gate for each following step, so the checks below stop at the
        ' first failing setting and post exactly one message.
        Dim RetBool As Boolean = True

        'min. Settings
        If RetBool = True AndAlso String.IsNullOrEmpty(pOldBlockName) = True Then
            RetBool = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("'Blockname to copy' nicht angegeben, Funktion abgebrochen.")
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No 'Blockname to copy' defined, function cancelled.")
            End If
        End If
        If RetBool = True AndAlso String.IsNullOrEmpty(pNewBlockName) = True Then
            RetBool = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("'Blockname NEW' nicht angegeben, Funktion abgebrochen.")
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No 'Blockname NEW' defined, function cancelled.")
            End If
        End If
        ' A template file is required even when nothing should be added. Trim is called on the
        ' field directly, so the path must not be Nothing; the default empty string passes Trim
        ' and fails the length test.
        If RetBool = True AndAlso (pNewAttMusterFile.Trim.Length <= 0 OrElse My.Computer.FileSystem.FileExists(pNewAttMusterFile) = False) Then
            RetBool = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Dateiname bei 'Attributes template' nicht angegeben oder ungültig, Funktion abgebrochen.")
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No filename for 'Attributes template' defined or exists, function cancelled.")
            End If

        End If

        If RetBool = True Then

            Dim TrAct As Transaction = Nothing
            Dim TrAct_Source As Transaction = Nothing
            Dim db_musterdatei As Database = Nothing

            Dim lck As DocumentLock = Nothing
            Try
                My.Settings.Save()
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction
                lck = AcadDoc.LockDocument

                ' Commas are turned into semicolons and the list is wrapped in delimiters, so
                ' "pos,Name;X" becomes ";POS;NAME;X;". Entries are not trimmed, so "A; B" holds "
                ' B" with its space.
                Dim AttDelToString As String = (";" & pAttributes2Delete.Replace(",", ";") & ";").ToUpper

                ' Opened for write because the new record is added to this table further down.
                Dim BlockTable As BlockTable = TrAct.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForWrite)
                If BlockTable.Has(pOldBlockName) = True Then
                    Dim IDOldBlock As ObjectId = BlockTable(pOldBlockName)

                    'neue Blockdef. erstellen
                    If BlockTable.Has(pNewBlockName) = False AndAlso IDOldBlock.IsValid AndAlso IDOldBlock.IsErased() = False Then
                        Dim BlkTabRec As BlockTableRecord = TrAct.GetObject(IDOldBlock, OpenMode.ForRead)
                        ' The clone is renamed before Add so the table stores it under the new
                        ' name; its entities are then cloned one by one in the loop below.
                        Dim BlkTabRec_NEW As BlockTableRecord = CType(BlkTabRec.Clone, BlockTableRecord)
                        BlkTabRec_NEW.Name = pNewBlockName
                        Dim IDNew As ObjectId = BlockTable.Add(BlkTabRec_NEW)
                        TrAct.AddNewlyCreatedDBObject(BlkTabRec_NEW, True)
                        ' Holds the uppercase tags of the attribute definitions kept in the copy.
                        ' Deleted tags are left out, so a template attribute with such a tag is
                        ' added again, which is how an attribute gets replaced.
                        Dim SourceATTDefs As New List(Of String)
                        For Each id_Original As ObjectId In BlkTabRec
                            Dim obj1_Source As Entity = TrAct.GetObject(id_Original, OpenMode.ForRead)
                            Dim CopyObj As Boolean = True
                            If TypeOf obj1_Source Is AttributeDefinition Then
                                Dim attdef As AttributeDefinition = obj1_Source
                                ' The surrounding semicolons force a whole-tag match: with
                                ' ";POS2;" in the list, tag "POS" is kept and tag "POS2" is
                                ' dropped.
                                If AttDelToString.Contains(";" & attdef.Tag.ToUpper & ";") Then
                                    CopyObj = False
                                Else
                                    SourceATTDefs.Add(attdef.Tag.ToUpper)
                                End If
                            End If
                            If CopyObj = True Then
                                ' Each kept entity is cloned, appended to the new record and
                                ' registered with the transaction, in that order, before the next
                                ' one.
                                Dim obj1_Clone As Entity = obj1_Source.Clone
                                BlkTabRec_NEW.AppendEntity(obj1_Clone)
                                TrAct.AddNewlyCreatedDBObject(obj1_Clone, True)

                            End If
                        Next
                        'ein paar Attribute hinzufügen
                        db_musterdatei = New Database(False, True)
                        db_musterdatei.ReadDwgFile(pNewAttMusterFile, FileOpenMode.OpenForReadAndAllShare, False, "")
                        ' The copy is committed before template attributes are cloned into it.
                        ' Clearing TrAct here is also the success signal read after the branch;
                        ' from here on, a later exception no longer removes the new block.
                        TrAct.Commit()
                        TrAct.Dispose()
                        TrAct = Nothing

                        TrAct_Source = db_musterdatei.TransactionManager.StartTransaction
                        Dim ms_Source As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct_Source, db_musterdatei, OpenMode.ForRead)

                        ' The DXF class name is checked on the id before the object is opened, so
                        ' only attribute definitions in the template's model space are opened; the
                        ' TryCast guards the cast.
                        For Each id_Source As ObjectId In ms_Source
                            If id_Source.IsValid AndAlso id_Source.IsErased = False _
                                    AndAlso id_Source.ObjectClass.DxfName.ToUpper = "ATTDEF" Then
                                Dim attdef As AttributeDefinition = TryCast(TrAct_Source.GetObject(id_Source, OpenMode.ForRead), AttributeDefinition)
                                If attdef IsNot Nothing Then
                                    ' Only tags collected from the source block are checked, not
                                    ' tags already imported, so a template holding the same tag
                                    ' twice adds both definitions.
                                    If SourceATTDefs.Contains(attdef.Tag.ToUpper) = False Then
                                        Dim IDsCopy_Source As New ObjectIdCollection
                                        IDsCopy_Source.Add(attdef.ObjectId)
                                        Dim idMapping_Source As New IdMapping
                                        ' With IDNew as owner the clone is appended to the new
                                        ' block definition. Ignore keeps existing symbol records
                                        ' of the drawing, such as a layer or text style of the
                                        ' same name, instead of overwriting them. A fresh
                                        ' IdMapping is used per attribute.
                                        AcadDoc.Database.WblockCloneObjects(IDsCopy_Source, IDNew, idMapping_Source, DuplicateRecordCloning.Ignore, False)
                                    End If
                                End If
                            End If
                        Next
                    Else
                        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                            TORTERIOAcConn.AcSendMessage("Block " & pNewBlockName & " existiert bereits in der aktuellen DWG-Datei.", True, False, True)
                        Else
                            TORTERIOAcConn.AcSendMessage("Block " & pNewBlockName & " already exists in current drawing.", True, False, True)
                        End If
                    End If
                    ' Reached with an open transaction only when the copy branch above was
                    ' skipped because the new name already exists; nothing was copied then, so
                    ' the run reports failure.
                    If Not TrAct Is Nothing AndAlso TrAct.IsDisposed = False Then TrAct.Commit()
                    ' Only the copy branch sets TrAct to Nothing, so this is True exactly when
                    ' that branch ran to its end without throwing.
                    RetBool = TrAct Is Nothing

                Else
                    If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                        TORTERIOAcConn.AcSendMessage("Block " & pOldBlockName & " existiert nicht in der aktuellen DWG-Datei.", True, False, True)
                    Else
                        TORTERIOAcConn.AcSendMessage("Block " & pOldBlockName & " does not exist in current drawing.", True, False, True)
                    End If
                    RetBool = False
                End If

            Catch ex As Exception
                ' An exception after the commit, for example from an unreadable template, still
                ' reports failure here, although the new block definition already exists in the
                ' drawing.
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Kopieren der Blockdefinition aufgetreten.", ex)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error copying block-definition", ex)
                End If
                RetBool = False
            Finally
                ' Disposes only what is still open. The template transaction is disposed before
                ' the database it belongs to, and the document lock is released last.
                If Not TrAct Is Nothing AndAlso TrAct.IsDisposed = False Then TrAct.Dispose()
                If Not TrAct_Source Is Nothing AndAlso TrAct_Source.IsDisposed = False Then TrAct_Source.Dispose()
                If Not db_musterdatei Is Nothing Then db_musterdatei.Dispose()
                If Not lck Is Nothing Then lck.Dispose()
            End Try

        End If
        Return RetBool

    End Function

    ''' <summary>
    ''' The settings fields start empty, so an unconfigured run is rejected by the checks in
    ''' executeFunction.
    ''' </summary>
    Private pOldBlockName As String = ""
    ''' <summary>
    ''' The ComponentModel attributes give the property grid its caption, help text and category;
    ''' the getter and setter only pass the field through.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Blockname to copy")>
    <System.ComponentModel.Description("Name of block to copy / Name der zu kopierenden Blockdefinition.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property OldBlockName() As String
        Get
            Return pOldBlockName
        End Get
        Set(value As String)
            pOldBlockName = value
        End Set
    End Property
    Private pNewBlockName As String = ""
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Blockname NEW")>
    <System.ComponentModel.Description("Name of block to create / Name der neuen Blockdefinition (der Kopie).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property NewBlockName() As String
        Get
            Return pNewBlockName
        End Get
        Set(value As String)
            pNewBlockName = value
        End Set
    End Property

    ''' <summary>
    ''' Although the help text names only ';', executeFunction also accepts ',' as a separator;
    ''' matching ignores case.
    ''' </summary>
    Private pAttributes2Delete As String = ""
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Attributes to delete")>
    <System.ComponentModel.Description("Names of attributes to be removed (separated by ';')." & vbNewLine _
         & "Namen von Attributen, die in der neuen Kopie zu löschen sind, Mehrfachangaben durch ';' getrennt.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property Attributes2Delete() As String
        Get
            Return pAttributes2Delete
        End Get
        Set(value As String)
            pAttributes2Delete = value
        End Set
    End Property

    Private pNewAttMusterFile As String = ""
    ''' <summary>
    ''' The Editor attribute lets the property grid open a DWG file picker for this value; the value
    ''' is still a plain path string that executeFunction checks for existence.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Attributes template file")>
    <System.ComponentModel.Description("DWG-file with attributes to be added to the new block-definition." & vbNewLine _
         & "Vorlagendatei, aus welcher zu entnehmen ist, welche Attriute hinzugefügt werden sollen.")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_DWG_OPEN), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property NewAttMusterFile() As String
        Get
            Return pNewAttMusterFile
        End Get
        Set(value As String)
            pNewAttMusterFile = value
        End Set
    End Property

End Class
#End Region

#Region "Script: BLOCK-insert 1xList"
''' <summary>
''' Read-only command: it opens objects only for reading and never commits its transaction.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_CADBLOCK_BlockInBlockList
    Inherits CBoxBase

    ''' <summary>
    ''' Returned by the TORTERIORegAppName and TORTERIORegAppID overrides; the name also appears in
    ''' the message posted when the module is not activated.
    ''' </summary>
    Private _TORTERIORegAppName As String = "CBox_Advanced"
    Private _TORTERIORegAppID As String = "5930"

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Block-in-Block Liste"
            Else
                Return "Block-in-block list"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "Gibt eine Liste von Block-in-Block Vorkommen."
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Lists block-in-block references."
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCK(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Block-in-Block Liste"
            Else
                Return "Block-in-block list"
            End If
        End Get
    End Property
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim RetStr As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            RetStr = "Diese Funktion fragt nach einer Blockeinfügung und gibt eine Liste von Block-in-Block Vorkommen aus."
        Else
            RetStr = "This function lets the user select a block-insertion and creates a list of block-in-block references."
        End If
        Return RetStr
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "*"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2019-10-02"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2019-10-02"
        End Get
    End Property

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim RetBool As Boolean = False
        Try
            RetBool = True
        Catch ex As Exception

        End Try
        Return RetBool
    End Function

    Public Overrides ReadOnly Property TORTERIORegAppName() As String
        Get
            Return _TORTERIORegAppName
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppID() As String
        Get
            Return _TORTERIORegAppID
        End Get
    End Property

    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean

        Dim RetBool As Boolean = True

        ' The whole command runs only if IsActivated accepts the executing assembly; otherwise a
        ' message naming the reg app and the assembly is posted and False is returned.
        If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) = True Then
            Dim TrAct As Transaction = Nothing
            Dim idBlockRef As ObjectId = ObjectId.Null
            Dim sList As String = ""

            'AUsw. Daten 
            If RetBool = True Then
                Try
                    TrAct = AcadDoc.Database.TransactionManager.StartTransaction

                    ' The transaction started above is passed to the selection helper; an invalid
                    ' id coming back is treated as "no block selected".
                    idBlockRef = TORTERIOAcTools.selectSingle_byBlockNames(TrAct, AcadDoc, "*", "Block wählen: ")

                    If idBlockRef.IsValid = False Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Block gewählt, Funktion abgebrochen.")
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("No block selected, function cancelled.")
                        End If
                        RetBool = False
                    End If
                Catch ex As Exception
                    If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Blockauswahl, Funktion abgebrochen.")
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error select a block insertion, function cancelled.")
                    End If
                    RetBool = False
                End Try
            End If

            If RetBool = True Then
                Try
                    ' The reference's BlockTableRecord property gives the definition it inserts,
                    ' and the walk starts there at depth 1.
                    Dim BlRef As BlockReference = TrAct.GetObject(idBlockRef, OpenMode.ForRead)
                    Dim BlTabRec As BlockTableRecord = TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead)
                    Call getSubItems(BlTabRec, TrAct, 1, sList)
                    TORTERIOAcConn.AcSendMessage(sList, True, True, True)

                Catch ex As Exception
                    If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung der Blockdefinition/Blockeinfügung.", ex)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating blockdefinítion/inserting block.", ex)
                    End If
                    RetBool = False
                End Try
            End If
            ' Disposing without Commit ends the transaction; nothing was opened for write, so
            ' nothing is lost.
            Try
                If Not TrAct Is Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            Catch ex As Exception

            End Try
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            End If
            RetBool = False
        End If

        Return RetBool

    End Function

    ''' <summary>
    ''' Recursive walk: each call appends one line for a definition, then recurses into the
    ''' definition of every block reference it contains, one depth deeper. RetStr is the shared
    ''' accumulator; the walk ends at definitions without nested references.
    ''' </summary>
    Private Sub getSubItems(ByRef BlTabRec As BlockTableRecord, ByRef TrAct As Transaction, ByVal Depth As Integer, ByRef RetStr As String)
        ' Space(Depth) gives Depth blanks, each turned into "--". Picking A, which holds B, which
        ' holds C, gives the lines "--A", "----B", "------C".
        RetStr &= vbNewLine & Space(Depth).Replace(" ", "--") & BlTabRec.Name
        Dim IDS_Printed As New List(Of String)
        ' Each nested reference is listed on its own, so a block inserted twice inside another
        ' appears twice, each time with its whole subtree.
        For Each idObj In BlTabRec
            If idObj.IsValid = True AndAlso idObj.IsErased = False AndAlso idObj.ObjectClass.DxfName = "INSERT" Then
                Dim blref As BlockReference = TrAct.GetObject(idObj, OpenMode.ForRead)
                If IDS_Printed.Contains(blref.Name) = False Then
                    Dim BrTabRec As BlockTableRecord = TrAct.GetObject(blref.BlockTableRecord, OpenMode.ForRead)
                    Call getSubItems(BrTabRec, TrAct, Depth + 1, RetStr)
                End If
            End If
        Next
    End Sub

End Class
#End Region

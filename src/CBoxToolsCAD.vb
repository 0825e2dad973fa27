Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>The CAD helpers of the script objects: constants, and records brought in from the
''' template drawing named in the settings (My.Settings.TemplateDWG).</summary>
Public Module CBoxToolsCAD

    Public Class CBoxConstants
        ''' <summary>Characters AutoCAD does not allow in symbol names.</summary>
        Public Const DisallowedCharForNAMES As String = "<>/\"":;?*|,=`"
        ''' <summary>Where users write for help with a job's set-up.</summary>
        Public Const TORTERIOHotlineEMail As String = "hotline@torterio.example"
        ' Group names, indexed by CBoxBase.LanguageCodeAsInt: 0 English, 1 German.
        Public Shared ReadOnly CBoxGroupName_CADDIV As String() = {"CAD miscellaneous", "CAD Diverses"}
        Public Shared ReadOnly CBoxGroupName_BLOCK As String() = {"Blocks", "Blöcke"}
        Public Shared ReadOnly CBoxGroupName_BLOCKATT As String() = {"Block attributes", "Blockattribute"}
        Public Shared ReadOnly CBoxGroupName_CAFMDIV As String() = {"CAFM miscellaneous", "CAFM Diverses"}
        Public Shared ReadOnly CBoxGroupName_DWGSTRUCTURE As String() = {"Drawing structure", "Zeichnungsstruktur"}
        Public Shared ReadOnly CBoxGroupName_PLOT As String() = {"Plot", "Plotten"}
        Public Shared ReadOnly CBoxGroupName_USERSPEC As String() = {"User specific", "Benutzerspezifisch"}
        Public Shared ReadOnly CBoxGroupName_USERSPECDALVOVO As String() = {"User specific DALVOVO", "Benutzerspezifisch DALVOVO"}
    End Class

    ''' <summary>
    ''' The symbol table record Name of the table TableIdName ("LayerTableId", "TextStyleTableId", ...)
    ''' in db: copied from the template drawing when the template has it (an existing record is
    ''' replaced), else the drawing's own record; an invalid id when neither has it.
    ''' </summary>
    Public Function importSymbTableFromTemplate(ByVal Name As String, ByVal TableIdName As String, ByVal db As Database, ByVal tr As Transaction, Optional ByVal MsgType As MsgTypes = MsgTypes.LogOnly) As ObjectId
        Dim destTable As SymbolTable = tr.GetObject(CallByName(db, TableIdName, CallType.Get), OpenMode.ForRead)
        Dim template As String = My.Settings.TemplateDWG
        If template <> "" AndAlso IO.File.Exists(template) Then
            Using src As New Database(False, True)
                src.ReadDwgFile(template, IO.FileShare.Read, True, "")
                Using srcTr As Transaction = src.TransactionManager.StartTransaction
                    Dim srcTable As SymbolTable = srcTr.GetObject(CallByName(src, TableIdName, CallType.Get), OpenMode.ForRead)
                    If srcTable.Has(Name) Then
                        Dim map As New IdMapping
                        src.WblockCloneObjects(New ObjectIdCollection({srcTable(Name)}), destTable.ObjectId, map, DuplicateRecordCloning.Replace, False)
                        Return map(srcTable(Name)).Value
                    End If
                End Using
            End Using
        End If
        If destTable.Has(Name) Then Return destTable(Name)
        MessageAdd2("'" & Name & "' not found in the template drawing ('" & template & "').", Nothing, MsgType, False, Nothing)
        Return ObjectId.Null
    End Function

    ''' <summary>Unlocks every locked layer; the names of those that were locked.</summary>
    Public Function unLockLayers(ByVal db As Database, ByVal tr As Transaction) As Specialized.StringCollection
        Dim names As New Specialized.StringCollection
        For Each id As ObjectId In CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
            Dim ltr As LayerTableRecord = tr.GetObject(id, OpenMode.ForRead)
            If ltr.IsLocked Then
                ltr.UpgradeOpen()
                ltr.IsLocked = False
                names.Add(ltr.Name)
            End If
        Next
        Return names
    End Function

    ''' <summary>Locks the layers named in LayerNames again (see unLockLayers).</summary>
    Public Sub reLockLayers(ByVal db As Database, ByVal tr As Transaction, ByVal LayerNames As Specialized.StringCollection)
        Dim lt As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
        For Each name As String In LayerNames
            If lt.Has(name) Then CType(tr.GetObject(lt(name), OpenMode.ForWrite), LayerTableRecord).IsLocked = True
        Next
    End Sub

    ''' <summary>True when Name matches one of the patterns (wild-cards '*', '?', '#'), ignoring case
    ''' unless CaseSensitive.</summary>
    Public Function isStringPartOfList(ByVal Name As String, ByVal Patterns As String(), Optional ByVal CaseSensitive As Boolean = False) As Boolean
        Return Patterns.Any(Function(p) If(CaseSensitive, Name Like p, Name.ToUpper Like p.ToUpper))
    End Function

    ''' <summary>
    ''' The block definition BlockName: the drawing's own, else (FromTemplate) the one brought in from
    ''' the template drawing; an invalid id when neither has it. FromBlockFolder: the block folder
    ''' holds no definitions of its own here.
    ''' </summary>
    Public Function getBlockDefByBlockName(ByVal BlockName As String, ByVal FromTemplate As Boolean, ByVal FromBlockFolder As Boolean, ByVal db As Database, ByVal tr As Transaction) As ObjectId
        Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
        If bt.Has(BlockName) Then Return bt(BlockName)
        If FromTemplate Then Return importSymbTableFromTemplate(BlockName, "BlockTableId", db, tr)
        Return ObjectId.Null
    End Function

    ''' <summary>
    ''' The layer LayerName: the drawing's own, else (FromTemplate) the template's, else a new layer
    ''' with default properties; an invalid id when it cannot be made.
    ''' </summary>
    Public Function createLayer(ByVal tr As Transaction, ByVal db As Database, ByVal LayerName As String, ByVal FromTemplate As Boolean) As ObjectId
        Dim id As ObjectId = createLayer(tr, db, LayerName, 7, -1, 0.0, "", True, False, MsgTypes.LogOnly)
        If id.IsNull AndAlso FromTemplate Then id = importSymbTableFromTemplate(LayerName, "LayerTableId", db, tr)
        If id.IsNull Then id = createLayer(tr, db, LayerName, 7, -1, 0.0, "", False, False, MsgTypes.LogOnly)
        Return id
    End Function

    ''' <summary>
    ''' The layer LayerName (any case) when the drawing has it; else, unless OnlyExisting (then Null),
    ''' a new layer with colour ColorIndex, LineWeight (-1: the default) and Linetype ("": Continuous);
    ''' Transparency is not applied (callers pass 0, opaque). SetCurrent makes it the current layer.
    ''' A failure is reported as MsgType and gives Null.
    ''' </summary>
    Public Function createLayer(ByVal tr As Transaction, ByVal db As Database, ByVal LayerName As String, ByVal ColorIndex As Short, ByVal LineWeight As Integer, ByVal Transparency As Double, ByVal Linetype As String, ByVal OnlyExisting As Boolean, ByVal SetCurrent As Boolean, ByVal MsgType As MsgTypes) As ObjectId
        Try
            Dim lt As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
            Dim id As ObjectId = If(lt.Has(LayerName), lt(LayerName), ObjectId.Null)
            If id.IsNull AndAlso Not OnlyExisting Then
                Dim ltr As New LayerTableRecord With {.Name = LayerName, .Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, ColorIndex)}
                If LineWeight >= 0 Then ltr.LineWeight = LineWeight
                If Linetype <> "" Then ltr.LinetypeObjectId = CType(tr.GetObject(db.LinetypeTableId, OpenMode.ForRead), LinetypeTable)(Linetype)
                lt.UpgradeOpen()
                id = lt.Add(ltr)
                tr.AddNewlyCreatedDBObject(ltr, True)
            End If
            If SetCurrent AndAlso Not id.IsNull Then db.Clayer = id
            Return id
        Catch ex As Exception
            MessageAdd2("Layer '" & LayerName & "' can't be created.", ex, MsgType, False, Nothing)
            Return ObjectId.Null
        End Try
    End Function

    ''' <summary>Whether the template drawing (My.Settings.TemplateDWG) has the linetype Name.</summary>
    Public Function findLinetypeByNameInTemplate(ByVal Name As String) As Boolean
        Dim template As String = My.Settings.TemplateDWG
        If template = "" OrElse Not IO.File.Exists(template) Then Return False
        Using src As New Database(False, True)
            src.ReadDwgFile(template, IO.FileShare.Read, True, "")
            Using tr As Transaction = src.TransactionManager.StartTransaction
                Return CType(tr.GetObject(src.LinetypeTableId, OpenMode.ForRead), LinetypeTable).Has(Name)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The entry Name of the dictionary DictIdName (a Database property, "MLeaderStyleDictionaryId")
    ''' in db: the drawing's own entry, else a copy of the template drawing's; an invalid id when
    ''' neither has it.
    ''' </summary>
    Public Function importDictionaryFromTemplate(ByVal DictIdName As String, ByVal Name As String, ByVal db As Database, ByVal tr As Transaction, Optional ByVal MsgType As MsgTypes = MsgTypes.LogOnly) As ObjectId
        Dim destDict As DBDictionary = tr.GetObject(CallByName(db, DictIdName, CallType.Get), OpenMode.ForRead)
        If destDict.Contains(Name) Then Return destDict.GetAt(Name)
        Dim template As String = My.Settings.TemplateDWG
        If template <> "" AndAlso IO.File.Exists(template) Then
            Using src As New Database(False, True)
                src.ReadDwgFile(template, IO.FileShare.Read, True, "")
                Using srcTr As Transaction = src.TransactionManager.StartTransaction
                    Dim srcDict As DBDictionary = srcTr.GetObject(CallByName(src, DictIdName, CallType.Get), OpenMode.ForRead)
                    If srcDict.Contains(Name) Then
                        Dim copy As DBObject = srcTr.GetObject(srcDict.GetAt(Name), OpenMode.ForRead).Clone()
                        destDict.UpgradeOpen()
                        Dim id As ObjectId = destDict.SetAt(Name, copy)
                        tr.AddNewlyCreatedDBObject(copy, True)
                        Return id
                    End If
                End Using
            End Using
        End If
        MessageAdd2("'" & Name & "' not found in the template drawing ('" & template & "').", Nothing, MsgType, False, Nothing)
        Return ObjectId.Null
    End Function

    ''' <summary>
    ''' Copies the record Name of the type TypeName ("BlockTableRecord", "LayerTableRecord", ...) from
    ''' the template drawing into db, in a transaction of its own; True when db has it afterwards.
    ''' TemplateDWG: another template than the settings' one ("" = the settings').
    ''' </summary>
    Public Function transferObjectFromTemplateDWG(ByVal Name As String, ByVal TypeName As String, ByVal db As Database, ByVal MsgType As MsgTypes, ByVal TemplateDWG As String) As Boolean
        Dim saved As String = My.Settings.TemplateDWG
        If TemplateDWG <> "" Then My.Settings.TemplateDWG = TemplateDWG
        Try
            Using tr As Transaction = db.TransactionManager.StartTransaction
                Dim id As ObjectId = importSymbTableFromTemplate(Name, TypeName.Replace("Record", "Id"), db, tr, MsgType)
                tr.Commit()
                Return Not id.IsNull
            End Using
        Finally
            My.Settings.TemplateDWG = saved
        End Try
    End Function

    ''' <summary>
    ''' Where the block BlockName is, as "file;name": "file;" when BlockName is an existing drawing
    ''' file (*.dwg); ";name" when the active drawing has it, "source;name" when the drawing
    ''' SourceDwgFile has it, "template;name" when (SearchTemplate) the template drawing has it,
    ''' "folder\name.dwg;" when (SearchBlockFolder) the block folder (My.Settings.BlockFolder) has that
    ''' drawing; ";" when the name already gives its file ("name=file"); "" when none has it.
    ''' </summary>
    Public Function findBlockByName(ByVal BlockName As String, Optional ByVal SearchTemplate As Boolean = True, Optional ByVal SearchBlockFolder As Boolean = True, Optional ByVal SourceDwgFile As String = "") As String
        If BlockName.Contains("=") Then Return ";"
        If BlockName.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase) AndAlso IO.File.Exists(BlockName) Then Return IO.Path.GetFullPath(BlockName) & ";"
        Dim doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        For Each file As String In {"", SourceDwgFile, If(SearchTemplate, My.Settings.TemplateDWG, "")}.Distinct
            Dim db As Database = If(file = "", doc?.Database, Nothing)
            If db Is Nothing AndAlso file <> "" AndAlso IO.File.Exists(file) Then
                db = New Database(False, True)
                db.ReadDwgFile(file, IO.FileShare.Read, True, "")
            End If
            If db Is Nothing Then Continue For
            Using tr As Transaction = db.TransactionManager.StartTransaction
                Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                If bt.Has(BlockName) Then Return file & ";" & CType(tr.GetObject(bt(BlockName), OpenMode.ForRead), BlockTableRecord).Name
            End Using
        Next
        Dim folder As String = My.Settings.BlockFolder
        If SearchBlockFolder AndAlso folder <> "" AndAlso IO.File.Exists(IO.Path.Combine(folder, BlockName & ".dwg")) Then
            Return IO.Path.GetFullPath(IO.Path.Combine(folder, BlockName & ".dwg")) & ";"
        End If
        Return ""
    End Function

End Module

Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>The CAD helpers of the script objects: constants, and records brought in from the
''' template drawing named in the settings (My.Settings.TemplateDWG).</summary>
Public Module CBoxToolsCAD

    Public Class CBoxConstants
        ''' <summary>Characters AutoCAD does not allow in symbol names.</summary>
        Public Const DisallowedCharForNAMES As String = "<>/\"":;?*|,=`"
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

End Module

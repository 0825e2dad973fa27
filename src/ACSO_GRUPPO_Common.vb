' Provides two AutoCAD script steps built on CBoxBase: one binds every resolved external reference
' into the drawing, the other saves the drawing under a computed name and DWG version. Each class
' returns localized name and description texts, using German when LanguageCodeShort starts with
' "DE" and English otherwise, and does its work in executeFunction, which receives the open
' Document and returns False on failure. The binding step records xref layer visibility before
' binding and reapplies it to the renamed layers afterwards. The save step builds its target path
' from its FileName setting, fills %FILENAME% and block attribute tokens (the latter through
' GetAttValue), saves, and can then queue a CLOSE command.
Imports TORTERIO

<Serializable>
Public Class AcScriptObjects_BindXRefs
    Inherits CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "XRefs binden"
            Else
                Return "Bind all XRefs"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "Bindet alle Xrefs"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "binds all Xrefs"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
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
                Return "XRefs binden"
            Else
                Return "Bind all XRefs"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Each language branch ends the text with a newline.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim TMP As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            TMP = "Diese Funktion bindet alle XRefs in der Zeichnung"
            TMP &= vbNewLine
        Else
            TMP = "This function binds all XRefs in the drawing"
            TMP &= vbNewLine
        End If
        Return TMP
    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "*"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2018-12-13"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2018-12-13"
        End Get
    End Property
    ''' <summary>
    ''' The Try body cannot throw, so this returns True and Path is not used.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim TMP As Boolean = False
        Try
            TMP = True
        Catch ex As Exception

        End Try
        Return TMP
    End Function
    ''' <summary>
    ''' Works in three phases inside one transaction under a document lock. First it records which
    ''' xref layers are frozen or off. Then it binds all resolved xrefs. Finally it reapplies those
    ''' states to the renamed layers. Any exception outside the per-layer loop discards the
    ''' transaction and returns False.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim TMP As Boolean = True
        Dim ta As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim acLockDoc As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Try
            ta = AcadDoc.Database.TransactionManager.StartTransaction
            acLockDoc = AcadDoc.LockDocument
            ' Both lists start and end with ";" so that a name can be matched as ";NAME;" without
            ' also matching a longer name that contains it.
            Dim layerfrostfunc As String = ";" 'names of all xref layers that are frozen
            Dim layeroffunc As String = ";" 'names of all xref layers that are off
            Dim acLyrTbl As Autodesk.AutoCAD.DatabaseServices.LayerTable
            acLyrTbl = ta.GetObject(AcadDoc.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
            For Each layerId As Autodesk.AutoCAD.DatabaseServices.ObjectId In acLyrTbl
                Dim actstlayer As Autodesk.AutoCAD.DatabaseServices.LayerTableRecord = DirectCast(ta.GetObject(layerId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.LayerTableRecord)
                ' A "|" in the name marks a layer that comes from an xref.
                If actstlayer.Name.Contains("|") Then
                    If actstlayer.IsFrozen Then
                        layerfrostfunc &= actstlayer.Name & ";"
                    End If
                    If actstlayer.IsOff Then
                        layeroffunc &= actstlayer.Name & ";"
                    End If
                End If
            Next
            Dim XrefIdsforReload As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
            Dim Xrefnames As String = ""
            Dim xRefGraph As Autodesk.AutoCAD.DatabaseServices.XrefGraph
            ' Passing False leaves erased (ghost) xref nodes out of the graph.
            xRefGraph = AcadDoc.Database.GetHostDwgXrefGraph(False)
            ' Collect the Object IDs for all loaded XREFs. 
            For XREFCount As Integer = 0 To xRefGraph.NumNodes - 1
                Dim xRefNode As Autodesk.AutoCAD.DatabaseServices.XrefGraphNode = xRefGraph.GetXrefNode(XREFCount)
                ' Determine the block table record of the XREF. 
                If xRefNode.XrefStatus = Autodesk.AutoCAD.DatabaseServices.XrefStatus.Resolved AndAlso xRefNode.BlockTableRecordId.IsNull = False Then
                    ' If the XREF is loaded, add the block record to the collection. 
                    XrefIdsforReload.Add(xRefNode.BlockTableRecordId)
                Else
                    ' If this XREF cannot be resolved, it is ignored. 
                End If
            Next
            ' With nothing to bind, the layer restore is skipped and the empty transaction is
            ' still committed.
            If XrefIdsforReload.Count > 0 Then
                ' False asks for a bind rather than an insert, so a dependent layer such as
                ' "PLAN|WALLS" becomes "PLAN$0$WALLS".
                AcadDoc.Database.BindXrefs(XrefIdsforReload, False)
                ' Xrefnames is passed as declared above, still empty. The layer restore below runs
                ' only when this helper returns a non-empty selection.
                Dim ss As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, Xrefnames, "*", True, False, "")
                If ss IsNot Nothing AndAlso ss.Count > 0 Then
                    ' The recorded names are rewritten to their post-bind form and uppercased for
                    ' a case-insensitive match. For example, ";Plan|Walls;" becomes
                    ' ";PLAN$0$WALLS;", which matches the bound layer "Plan$0$Walls".
                    layerfrostfunc = layerfrostfunc.Replace("|", "$0$").ToUpper
                    layeroffunc = layeroffunc.Replace("|", "$0$").ToUpper
                    For Each layerId As Autodesk.AutoCAD.DatabaseServices.ObjectId In acLyrTbl
                        ' Errors are caught per layer, so a layer that rejects the change is
                        ' skipped and the loop goes on.
                        Try
                            ' Every layer is opened for write, including layers that get no
                            ' change.
                            Dim actstlayer As Autodesk.AutoCAD.DatabaseServices.LayerTableRecord = DirectCast(ta.GetObject(layerId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.LayerTableRecord)
                            ' Layer "0" is left untouched.
                            If actstlayer.Name <> "0" Then
                                If layerfrostfunc.Contains(";" & actstlayer.Name.ToUpper & ";") Then
                                    actstlayer.IsFrozen = True
                                End If
                                If layeroffunc.Contains(";" & actstlayer.Name.ToUpper & ";") Then
                                    actstlayer.IsOff = True
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If
            ' The commit keeps the restored layer states. It is reached only when nothing above
            ' throws.
            ta.Commit()
        Catch ex As Exception
            ' Disposing without Commit aborts the transaction, so no layer changes are kept.
            If ta IsNot Nothing Then
                ta.Dispose()
            End If
            TMP = False
        Finally
            If ta IsNot Nothing Then
                ta.Dispose()
            End If
            ' The lock is released after the transaction.
            If acLockDoc IsNot Nothing Then
                acLockDoc.Dispose()
            End If
        End Try
        Return TMP
    End Function
End Class

<Serializable>
Public Class AcScriptObjects_SaveAs
    Inherits CBoxBase

    ''' <summary>
    ''' Defaults to the current DWG format. It is applied only when the target differs from the open
    ''' file's name.
    ''' </summary>
    Private pfileversion As Autodesk.AutoCAD.DatabaseServices.DwgVersion = Autodesk.AutoCAD.DatabaseServices.DwgVersion.Current
    ''' <summary>
    ''' Empty means save in place under the document's current name.
    ''' </summary>
    Private pFileName As String = ""
    ''' <summary>
    ''' When set, a CLOSE command is queued after a successful save.
    ''' </summary>
    Private pcloseAfterSave As Boolean = False

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Datei speichern unter"
            Else
                Return "Save File as"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "Speichert die Datei unter einem anderen Dateinamen/Version"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Save File with different name/version"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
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
                Return "Datei speichern unter"
            Else
                Return "Save File as"
            End If
        End Get
    End Property
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim TMP As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            TMP = "Diese Funktion speichert die Datei unter einem anderen Namen/einer anderen Version."
            TMP &= vbNewLine
        Else
            TMP = "This function saves the drawing to a different name/version."
            TMP &= vbNewLine
        End If
        Return TMP
    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "*"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2018-12-13"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2018-12-13"
        End Get
    End Property
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox"
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim TMP As Boolean = False
        Try

            TMP = True
        Catch ex As Exception

        End Try
        Return TMP
    End Function

    ''' <summary>
    ''' Resolves the target path, fills in its tokens, creates the folder if needed, and then either
    ''' saves in place or saves under the new name. Errors show a message box and return False; a
    ''' failure while filling tokens returns False without a message and without saving.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Try
            Dim TMP As Boolean = True
            Dim newstr As String = ""
            ' With no FileName, no tokens are parsed and newstr equals AcadDoc.Name, so the
            ' in-place Save branch below is taken.
            If pFileName = String.Empty Then
                newstr = AcadDoc.Name
            Else
                ' The name is treated as absolute when it has a drive (":\" from the second
                ' character, as in "D:\out\x") or starts with a UNC "\\"; otherwise it is taken
                ' relative to the drawing's folder.
                If pFileName.Substring(1).StartsWith(":\") OrElse pFileName.StartsWith("\\") Then
                    newstr = pFileName
                Else
                    newstr = System.IO.Path.GetDirectoryName(AcadDoc.Name) & "\" & pFileName
                End If

                ' For example, drawing "C:\P\A1.dwg" with FileName "out\%FILENAME%_v2" gives
                ' "C:\P\out\A1_v2" here and "C:\P\out\A1_v2.DWG" after the next line. %FILENAME%
                ' is replaced before the token loop, so that loop never reads it as a block token.
                newstr = newstr.Replace("%FILENAME%", System.IO.Path.GetFileNameWithoutExtension(AcadDoc.Name))
                ' The check ignores case, and a missing extension is appended as upper-case
                ' ".DWG".
                If Not newstr.ToUpper.EndsWith(".DWG") Then newstr = newstr & ".DWG"
                'parse attributes for new Filename
                '%BLOCKNAME|ATTRIBUTNAME%
                Dim ta As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim acLockDoc As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Try
                    ' The transaction is used only to read attribute values and is never
                    ' committed.
                    ta = AcadDoc.Database.TransactionManager.StartTransaction
                    acLockDoc = AcadDoc.LockDocument
                    Dim attblock As String
                    ' Each %BLOCK|ATTR% token is replaced by that attribute's value, with dots
                    ' turned into "_". For example, "%TITLE|NO%" with value "A.12" becomes
                    ' "A_12". A token that finds no block becomes empty. A single unmatched
                    ' "%" makes Substring throw: the result is False and nothing is saved.
                    While newstr.Contains("%")
                        attblock = newstr.Substring(newstr.IndexOf("%") + 1)
                        attblock = attblock.Substring(0, attblock.IndexOf("%"))
                        Dim val As String = GetAttValue(AcadDoc, ta, attblock)
                        newstr = newstr.Replace("%" & attblock & "%", val.Replace(".", "_"))
                    End While
                    ta.Dispose()
                Catch ex As Exception
                    If ta IsNot Nothing Then
                        ta.Dispose()
                    End If
                    TMP = False
                Finally
                    If ta IsNot Nothing Then
                        ta.Dispose()
                    End If
                    If acLockDoc IsNot Nothing Then
                        acLockDoc.Dispose()
                    End If
                End Try
                ' A token failure stops the method here, before any folder is created or any file
                ' is written.
                If Not TMP Then Return TMP
            End If
            ' CreateDirectory also creates any missing parent folders.
            If Not IO.Directory.Exists(System.IO.Path.GetDirectoryName(newstr)) Then
                IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(newstr))
            End If

            ' The comparison ignores case, so "a1.DWG" and "A1.dwg" count as the same file and go
            ' to Save.
            If newstr.ToLower <> AcadDoc.Name.ToLower Then
                Try
                    AcadDoc.Database.SaveAs(newstr, pfileversion)
                Catch ex2 As Autodesk.AutoCAD.Runtime.Exception
                    ' A failed SaveAs is tried once more; if the retry also fails, the exception
                    ' goes to the outer handler.
                    AcadDoc.Database.SaveAs(newstr, pfileversion)
                End Try

            Else
                ' Saving in place does not use pfileversion.
                AcadDoc.Database.Save()
            End If

            ' The command is queued on the document and runs after this method returns; "_YES"
            ' answers the save prompt.
            If Me.closeAfterSave Then AcadDoc.SendStringToExecute("(command ""_CLOSE"" ""_YES"")" & vbCr, False, True, True)
            Return TMP
        Catch ex As Exception
            MsgBox("Error saving file (" & ex.Message & ")")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the value of one attribute across all references of one block, given "BLOCK|ATTR".
    ''' It returns "" when nothing matches or anything fails, and "XXX" when the references
    ''' disagree.
    ''' </summary>
    Private Function GetAttValue(ByVal acaddoc As Autodesk.AutoCAD.ApplicationServices.Document, ta As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal attfunc As String) As String

        Try
            Dim blname As String = attfunc.Split("|".ToCharArray)(0)
            ' Input without a "|" makes index 1 fail, and the Catch returns "".
            Dim attname As String = attfunc.Split("|".ToCharArray)(1)

            ' Selects the references of the named block; blocks that are not found yield an empty
            ' result.
            Dim ss As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(acaddoc.Editor, blname, "*", False, False, "")
            Dim attval As String = ""
            If ss IsNot Nothing AndAlso ss.GetObjectIds.Length > 0 Then

                Dim dbcoll As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection = TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, ta, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)

                For Each blRef As Autodesk.AutoCAD.DatabaseServices.BlockReference In dbcoll
                    Dim newattval As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blRef.AttributeCollection, attname)
                    ' An empty value seen before any non-empty value is replaced by the next
                    ' value, but a later mismatch gives "XXX". For example, values "", "A", "A"
                    ' give "A", while "A", "", "A" give "XXX".
                    If attval = String.Empty Then
                        attval = newattval
                    Else
                        If attval <> newattval Then
                            attval = "XXX"
                            Exit For
                        End If
                    End If
                Next
            End If

            Return attval

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Shown in the property grid under "Function-Details". The type converter controls how the DWG
    ''' versions are listed.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
         System.ComponentModel.DisplayName("FileVersion"),
         System.ComponentModel.Description("Version to save" & vbNewLine & "Dateiversion zum speichern"),
         System.ComponentModel.Category("Function-Details"),
         System.ComponentModel.TypeConverter(GetType(CBoxToolsCAD.CBoxTypeConverters.AcFileVersionConverter))>
    Public Property fileversion() As Autodesk.AutoCAD.DatabaseServices.DwgVersion
        Get
            Return Me.pfileversion
        End Get
        Set(ByVal value As Autodesk.AutoCAD.DatabaseServices.DwgVersion)
            Me.pfileversion = value
        End Set
    End Property
    ''' <summary>
    ''' May be absolute or relative to the drawing's folder, and may contain %FILENAME% and
    ''' %BLOCK|ATTR% tokens that executeFunction resolves.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
        System.ComponentModel.DisplayName("Filename"),
        System.ComponentModel.Description("filename to save" & vbNewLine & "Dateiname der gespeicherten Datei(Wenn leer wird der aktuelle verwendet)"),
         System.ComponentModel.Category("Function-Details")>
    Public Property FileName() As String
        Get
            Return Me.pFileName
        End Get
        Set(ByVal value As String)
            Me.pFileName = value
        End Set
    End Property
    ''' <summary>
    ''' When True, executeFunction queues a CLOSE command after saving.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
        System.ComponentModel.DisplayName("Close"),
        System.ComponentModel.Description("Close file after save" & vbNewLine & "Datei nach dem speichern schliessen"),
         System.ComponentModel.Category("Function-Details")>
    Public Property closeAfterSave() As Boolean
        Get
            Return Me.pcloseAfterSave
        End Get
        Set(ByVal value As Boolean)
            Me.pcloseAfterSave = value
        End Set
    End Property

End Class

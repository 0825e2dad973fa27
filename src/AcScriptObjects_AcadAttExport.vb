' Exports the attribute values of the drawing's block references to an XML file or to a table in
' an Access file (ACCDB or MDB). executeFunction checks activation and collects block references
' filtered by block and layer name. It then fills one DataTable: fixed columns for handle,
' position, layer and block name, plus one text column per exported attribute tag, added as tags
' are met. The extension of the export name chooses the output. XML is written straight from the
' DataTable; for Access, createMdbStructure first rebuilds the table and ADO then inserts the
' rows. isToExport filters tags through a cached pattern list that the AttributeNames setter
' clears.
Imports CBox_BASE
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

<System.Serializable()> Public Class AcScriptObjects_AcadAttExport
    Inherits CBoxBase

    ''' <summary>
    ''' Name of the DataTable and of the Access table. In an existing Access file, a table with this
    ''' name (in any letter case) is dropped and rebuilt on every export.
    ''' </summary>
    Private Const pTableName As String = "BlockAttributes"
    ''' <summary>
    ''' Provider prefix for ACCDB files; the file path and a closing ";" are appended to it. MDB
    ''' files use a Jet 4.0 string built inline instead.
    ''' </summary>
    Private Const pOleDbConnStr As String =
        "Provider=Microsoft.ACE.OLEDB.12.0;Data Source="
    ''' <summary>
    ''' Default export name. The "&lt;DWGNAME&gt;" placeholder is replaced by the drawing's path
    ''' without its extension, and the final extension (.xml, .mdb or .accdb) selects the output
    ''' format.
    ''' </summary>
    Private pFileName As String = "<DWGNAME>_BlockAttributes.xml"
    ''' <summary>
    ''' Layer and block name filters, passed as they stand to the selection helper; "*" is the
    ''' default.
    ''' </summary>
    Private pBlockLayerNames As String = "*"
    Private pBlockNames As String = "*"
    ''' <summary>
    ''' Attribute tag filter, split into patterns by isToExport; "*" matches every tag.
    ''' </summary>
    Private pAttNames As String = "*"

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' The German text is chosen when the short language code starts with "DE" in any
            ' letter case; every other language gets the English text.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Export Blockdaten nach XML, ACCDB, MDB"
            Else
                Return "Export Attributes to XML, ACCDB, MDB"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return String.Concat(AcScriptItemGroupName, ": " & vbCrLf, "Block-Attributdaten in externe Datei exportieren (XML/ACCDB/MDB)")
            Else
                Return String.Concat(AcScriptItemGroupName, ": " & vbCrLf, "Block-Attribute Extract: extract attribute values to an external file (XML/ACCDB/MDB)")
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group label comes from a constants table indexed by the numeric language code,
            ' so it follows the same language setting as the texts above.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCKATT(LanguageCodeAsInt)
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
                Return "Export Blockdaten nach XML, ACCDB, MDB"
            Else
                Return "Export Attributes to XML, ACCDB, MDB"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds the long help text line by line, joined with vbCrLf, in German or English by the same
    ''' "DE" prefix test.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String

        Dim mDescript As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            mDescript = "Diese Funktion exportiert alle Blockattribute in eine XML oder ACCDB Tabelle (oder MDB als älteres Format)."
            mDescript &= vbCrLf & "Der Typ XML oder ACCDB oder MDB wird durch die Dateinamensangabe bestimmt."
            mDescript &= vbCrLf & "Für Access (ACCDB oder MDB) kann es erforderlich sein, 'Microsoft Access Database Engine' zu installieren."
            mDescript &= vbCrLf
            mDescript &= vbCrLf & "Ausgegeben werden folgende Werte:"
            mDescript &= vbCrLf & "   Handle des Blocks"
            mDescript &= vbCrLf & "   Einfügepunkt des Blocks (X/Y/Z)"
            mDescript &= vbCrLf & "   Layer des Blocks"
            mDescript &= vbCrLf & "   Attributswerte für die angegebenen Attribute"
            mDescript &= vbCrLf
            mDescript &= vbCrLf & "Exportdateiname: ein gültiger Dateiname (XML/ACCDB/MDB) ist anzugeben, der Pfad muss existieren, existiert eine Datei dazu, wird diese automatisch überschrieben."
            mDescript &= vbCrLf & "Eine besondere Form des Dateinamens kann z.B. sein: <DWGNAME>_BlockAttributes.xml ... hier wird der Begriff '<DWGNAME>' ersetzt durch den Dateinamen+Pfad der aktuellen DWG-Datei. Wenn die DWG-Datei den Namen 'C:\TEMP\LAGEPLAN.dwg' hätte, würde daraus 'C:\TEMP\LAGEPLAN_BlockAttributes.xml'"
            mDescript &= vbCrLf
            mDescript &= vbCrLf & "Gefiltert kann werden nach Layernamen, Blocknamen, hier dürfen Mehrfachangaben erfolgen, durch ';' getrennt und auch WildChar (Stern und Fragezeichen) verwendet werden, z.B. Blocknamen = 'WAND*;FENST*;TUER*' bedeutet suche alle Blöcke mit Namen WANDxxxx und FENSTxxxxx und TUERxxxx und werte diese aus."
            mDescript &= vbCrLf
            mDescript &= vbCrLf & "Attributsbezeichnungen, welche auszugeben sind, können ebenfalls mit ';' getrennt einzeln angegeben werden oder mit WildChar definiert werden. Nur ein * in diesem Feld bedeutet alle Attribute auszugeben."
        Else
            mDescript = "This function exports all block-attributes into a XML-file or into ACCDB (or MDB as older format) Tabelle."
            mDescript &= vbCrLf & "The Type XML or ACCDB or MDB is defined by the extension of the filename."
            mDescript &= vbCrLf & "To create Access (ACCDB oder MDB) it might be needed to install 'Microsoft Access Database Engine'."
            mDescript &= vbCrLf
            mDescript &= vbCrLf & "The following values will be exported:"
            mDescript &= vbCrLf & "   Handle of Blocks"
            mDescript &= vbCrLf & "   Insertionpoint of Blocks (X/Y/Z)"
            mDescript &= vbCrLf & "   Layer of Blocks"
            mDescript &= vbCrLf & "   Attributvalues for defined Attributes"
            mDescript &= vbCrLf
            mDescript &= vbCrLf & "Exportfilename: a valid filename+extension (XML/ACCDB/MDB) has to be defined, the folder needs to exist. If the file already exists it will be overridden automatically."
            mDescript &= vbCrLf & "A special syntax to define a filename could be: <DWGNAME>_BlockAttributes.xml ... in that case the part '<DWGNAME>' will be replaced by folder & filename of your current DWG-file. So if your DWG-file is 'C:\TEMP\FLOORPLAN.DWG' the export-file will get the name 'C:\TEMP\FLOORPLAN_BlockAttributes.xml'."
            mDescript &= vbCrLf
            mDescript &= vbCrLf & "To filter to objects you can define layer- and blockname-filters. Within that properties multiple names can be defined by separating them by ';' ... also WildChar can be used (asterisk und questionmark), e.g.. Blockname(s) = 'WALL*;WIND*;DOOR*' will search for all block-insertions with names like WALLxxxx and WINDxxxxx as well as DOORxxxx."
            mDescript &= vbCrLf
            mDescript &= vbCrLf & "Attributenames to export can also be defined by multiple names separated by ';' as well as using WildChars. Just using '*' (asterisk) will export all attributes defined within the block-insertion."
        End If

        Return mDescript

    End Function
    ''' <summary>
    ''' Also shown in the "not activated" message from executeFunction, together with the assembly
    ''' name.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String
        Get
            Return "CBox_BlockRefExport_XML"
        End Get
    End Property
    Public Overrides ReadOnly Property TORTERIORegAppID As String
        Get
            Return "5921"
        End Get
    End Property
    ''' <summary>
    ''' Nothing inside the Try can raise, so this sets and returns True whatever Path is.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean

        Dim isValid As Boolean = False

        Try

            isValid = True

        Catch ex As Exception
        End Try

        Return isValid

    End Function
    ''' <summary>
    ''' Returns True when the export finished or nothing was selected. It returns False when the
    ''' module is not activated, no row was collected, the extension is unknown, or an error occurs.
    ''' Errors are reported through TORTERIOMessaging and are not thrown to the caller.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean

        Dim isOK As Boolean = False

        With Me

            Dim thisAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly

            ' The activation check is made against this assembly; when it fails, the else branch
            ' reports it and nothing is read.
            If .IsActivated(thisAssembly) Then

                Dim objTR As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

                Try

                    ' The transaction is used only to open objects ForRead. It is disposed in
                    ' Finally without a commit, so the drawing is left unchanged.
                    objTR = AcadDoc.TransactionManager.StartTransaction

                    ' read block-selection
                    Dim mObjectsIDs As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, objTR, pBlockNames, pBlockLayerNames, True, False, "")

                    ' An empty or missing selection is treated as success (isOK = True below),
                    ' with no file written.
                    If Not mObjectsIDs Is Nothing AndAlso mObjectsIDs.Count > 0 Then
                        ' write Blockinfos to Dataset -> Datatable
                        Dim TB_Data As DataTable
                        ' The six fixed columns come first. The empty third argument means no
                        ' expression column, so each cell holds plain data. The position columns
                        ' are Double, and createMdbStructure maps them to adDouble.
                        Dim DS_Data As New DataSet
                        TB_Data = DS_Data.Tables.Add(pTableName)
                        With TB_Data.Columns
                            .Add(New DataColumn("EntHandle", GetType(String), ""))
                            .Add(New DataColumn("EntPntX", GetType(Double), ""))
                            .Add(New DataColumn("EntPntY", GetType(Double), ""))
                            .Add(New DataColumn("EntPntZ", GetType(Double), ""))
                            .Add(New DataColumn("EntLayer", GetType(String), ""))
                            .Add(New DataColumn("BlockName", GetType(String), ""))
                        End With

                        ' add Attribute Attributes
                        For Each mID As Autodesk.AutoCAD.DatabaseServices.ObjectId In mObjectsIDs
                            ' Invalid or erased ids are skipped, so the loop never opens a deleted
                            ' object.
                            If mID.IsValid AndAlso Not mID.IsErased Then
                                Dim mEnt As Autodesk.AutoCAD.DatabaseServices.BlockReference = TORTERIOAcTools.getObjectByObjectID(objTR, mID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                                ' Only block references that carry attributes can produce a row. A
                                ' block whose attributes all fail the tag filter produces none
                                ' either, because the row is created lazily below.
                                If Not mEnt Is Nothing AndAlso
                                    Not mEnt.AttributeCollection Is Nothing AndAlso
                                    mEnt.AttributeCollection.Count > 0 Then

                                    ' new Datarow
                                    Dim TR As DataRow = Nothing

                                    ' read atts
                                    For Each AttId As Autodesk.AutoCAD.DatabaseServices.ObjectId In mEnt.AttributeCollection
                                        ' Erased or invalid attribute ids are skipped, like the
                                        ' block ids above.
                                        If AttId.IsValid AndAlso Not AttId.IsErased Then
                                            Dim mAttDef As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TORTERIOAcTools.getObjectByObjectID(objTR, AttId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                                            ' The tag filter is case-insensitive. With
                                            ' AttributeNames "POS*;NR", tags "pos_1" and "Nr" pass
                                            ' and "TYPE" is dropped.
                                            If isToExport(mAttDef.Tag) Then
                                                ' check or add columns
                                                Dim mColName As String = getValidColumnName(mAttDef.Tag.ToUpper)
                                                ' Columns are keyed by the upper-cased tag with dots
                                                ' removed, so "Pos.1" and "POS1" share a column
                                                ' "POS1". If a block has two tags that map to the
                                                ' same column, the later value overwrites the
                                                ' earlier one in that row.
                                                If Not TB_Data.Columns.Contains(mColName) Then
                                                    TB_Data.Columns.Add(New DataColumn(mColName, GetType(String), ""))
                                                End If

                                                ' write block-basedata into row
                                                If TR Is Nothing Then
                                                    ' The row is created on the first exported attribute
                                                    ' of a block, so each block reference gives at most
                                                    ' one row, and every tag of that block writes into
                                                    ' it.
                                                    TR = TB_Data.Rows.Add()
                                                    ' The handle is stored as a hex string, e.g. a
                                                    ' handle value of 4015 becomes "FAF".
                                                    TR("EntHandle") = Hex(mID.Handle.Value)
                                                    With mEnt.Position
                                                        ' Coordinates are rounded to 7 decimal places, e.g.
                                                        ' 12.123456789 becomes 12.1234568.
                                                        TR("EntPntX") = Math.Round(.X, 7)
                                                        TR("EntPntY") = Math.Round(.Y, 7)
                                                        TR("EntPntZ") = Math.Round(.Z, 7)
                                                    End With
                                                    TR("EntLayer") = mEnt.Layer


                                                    ' get BlockName
                                                    If mEnt.IsDynamicBlock AndAlso
                                                        mEnt.Name.StartsWith("*") Then
                                                        ' A dynamic block whose properties were changed
                                                        ' points to an anonymous block named with a leading
                                                        ' "*". The helper is asked for the block's real name
                                                        ' in that case; all other blocks report mEnt.Name as
                                                        ' it stands.
                                                        TR("BlockName") = TORTERIOAcTools.getBlockName(objTR, mEnt, True)
                                                    Else
                                                        TR("BlockName") = mEnt.Name
                                                    End If

                                                End If
                                                ' write value
                                                TR(mColName) = mAttDef.TextString
                                            End If
                                        End If
                                    Next AttId

                                End If
                            End If
                        Next

                        ' When no block produced a row, nothing is written, no message is shown,
                        ' and isOK stays False.
                        If TB_Data.Rows.Count > 0 Then
                            ' The format is chosen from the configured name, before any
                            ' placeholder replacement, by its upper-cased extension.
                            If pFileName.ToUpper.EndsWith(".XML") Then
                                ' write to xml-file
                                TORTERIOAcConn.AcSendMessage("Tabelle 'BlockAttributes' wird exportiert", True, True, True)

                                ' This is the same DataTable instance as TB_Data, looked up by
                                ' name in the DataSet.
                                Dim RB_XML As DataTable = DS_Data.Tables(pTableName)

                                ' create path for dwg+attributeTable naming
                                Dim mPath As String = pFileName.ToUpper
                                ' The name was upper-cased first, so "<dwgname>" in any case
                                ' is found. The placeholder is replaced by the drawing's Name
                                ' without its extension.
                                If mPath.Contains("<DWGNAME>") Then
                                    mPath = mPath.Replace("<DWGNAME>", IO.Path.ChangeExtension(AcadDoc.Name, Nothing))
                                End If
                                ' A path that still ends in ".DWG" loses those four characters.
                                ' With the default name, it keeps its ".XML" ending and is used as
                                ' it stands.
                                If mPath.ToUpper.EndsWith(".DWG") Then mPath = mPath.Substring(0, mPath.Length - 4)

                                ' These checks look for the path with ".xml" or "_Schema.xml"
                                ' appended and delete any file found there before writing.
                                If My.Computer.FileSystem.FileExists(mPath & ".xml") Then My.Computer.FileSystem.DeleteFile(mPath & ".xml")
                                If My.Computer.FileSystem.FileExists(mPath & "_Schema.xml") Then My.Computer.FileSystem.DeleteFile(mPath & "_Schema.xml")

                                ' The data is written to mPath itself, e.g.
                                ' "C:\TEMP\PLAN_BLOCKATTRIBUTES.XML". The schema goes beside it
                                ' with "_Schema.xml" appended to that full name.
                                RB_XML.WriteXml(mPath)
                                RB_XML.WriteXmlSchema(mPath & "_Schema.xml")
                                isOK = True

                            ElseIf pFileName.ToUpper.EndsWith(".MDB") OrElse
                                   pFileName.ToUpper.EndsWith(".ACCDB") Then

                                'create MDB & add table
                                Dim mEXT As String = ".mdb"
                                ' The extension is only appended below when the built path ends in
                                ' ".DWG". Otherwise the path keeps the extension from the
                                ' configured name.
                                If pFileName.ToUpper.EndsWith(".ACCDB") Then
                                    mEXT = ".ACCDB"
                                End If

                                Dim mPath As String = pFileName.ToUpper
                                If mPath.Contains("<DWGNAME>") Then
                                    mPath = mPath.Replace("<DWGNAME>", IO.Path.ChangeExtension(AcadDoc.Name, Nothing))
                                End If
                                ' The whole path is upper case here, apart from the inserted
                                ' drawing path, so the Access file name comes out in upper case.
                                ' The ".DWG" test only strips and re-extends names that end in
                                ' ".DWG".
                                If mPath.ToUpper.EndsWith(".DWG") Then mPath = mPath.Substring(0, mPath.Length - 4) & mEXT

                                ' killMdbBefore is False, so an existing Access file keeps its
                                ' other tables; only the export table is dropped and recreated.
                                ' Rows are written only if that rebuild succeeded.
                                If createMdbStructure(mPath, False, TB_Data) Then
                                    ' create connection & recordset
                                    Dim mOLEDBCONSTR As String = ""
                                    ' This connection string must match the one createMdbStructure
                                    ' builds for the same path: ACE for ".ACCDB", Jet 4.0 with
                                    ' Engine Type 4 otherwise.
                                    If mPath.ToUpper.EndsWith("ACCDB") Then
                                        ' read data
                                        mOLEDBCONSTR = pOleDbConnStr & mPath & ";"
                                    Else
                                        mOLEDBCONSTR = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mPath & ";Jet OLEDB:Engine Type=4"
                                    End If

                                    Dim mConn As ADODB.Connection = Nothing
                                    Try
                                        mConn = New ADODB.Connection
                                        mConn.ConnectionString = mOLEDBCONSTR
                                        mConn.Open()

                                        'create recordset
                                        Dim mRecSet As New ADODB.Recordset
                                        Try
                                            ' A dynamic cursor with optimistic locking is needed
                                            ' because the loop below calls AddNew and Update on
                                            ' this recordset.
                                            mRecSet.Open("SELECT * FROM " & TB_Data.TableName, mConn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                                            ' delete all data
                                            Dim mCanc As Integer = 10000
                                            ' The loop clears any rows still in the table. It is
                                            ' capped at 10000 passes, so it ends even if
                                            ' RecordCount stays above zero.
                                            While mRecSet.RecordCount > 0 AndAlso mCanc > 0
                                                mRecSet.Delete(ADODB.AffectEnum.adAffectAll)
                                                mCanc -= 1
                                            End While

                                            'write values
                                            TORTERIOAcConn.AcSendMessage("Tabelle '" & TB_Data.TableName & "' wird exportiert", True, True, True)
                                            ' Each DataTable row becomes one new record. Fields
                                            ' are matched by column name. The names agree because
                                            ' both getValidColumnName and createMdbStructure strip
                                            ' dots.
                                            For Each R As DataRow In TB_Data.Rows
                                                mRecSet.AddNew()
                                                For Each C As DataColumn In TB_Data.Columns
                                                    ' DBNull cells are skipped and the field is left at
                                                    ' its default. These are the attribute columns for
                                                    ' tags a given block does not have.
                                                    If Not IsDBNull(R(C.ColumnName)) Then
                                                        mRecSet.Fields(C.ColumnName).Value = R(C.ColumnName)
                                                    End If
                                                Next
                                                ' Update is called for each row, so the rows written
                                                ' before a failure stay in the table.
                                                mRecSet.Update()
                                            Next

                                            isOK = True
                                        Catch ex As Exception
                                            ' Failures while opening the recordset or writing rows
                                            ' end up here. The connection is still closed by the
                                            ' outer Finally.
                                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                                TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei Ausgabe in Datenbank.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                            Else
                                                TORTERIOMessaging.MessageAdd2("Unknown error while writing to database.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                            End If
                                            isOK = False
                                        End Try
                                    Catch ex As Exception
                                        ' Failures while creating or opening the connection end up
                                        ' here.
                                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                            TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei Ausgabe in Datenbank.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                        Else
                                            TORTERIOMessaging.MessageAdd2("Unknown error while writing to database.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                        End If
                                        isOK = False
                                    Finally
                                        ' Close errors are swallowed, so a failed close neither
                                        ' changes isOK nor masks an earlier error.
                                        If Not mConn Is Nothing Then
                                            Try
                                                mConn.Close()
                                            Catch ex As Exception 'exceptions just because of waiting for CLOSE-command from ADO
                                            End Try
                                            mConn = Nothing
                                        End If
                                    End Try

                                End If
                            Else
                                ' Any other extension writes nothing and leaves isOK False.
                                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    TORTERIOMessaging.MessageAdd2("Keinen gültigen Ausgabetyp angegeben, die Ausgabe muss entweder XML oder ACCDB oder MDB sein, daher der 'ExportDateiName' mit .xml oder .accdb oder .mdb enden", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                Else
                                    TORTERIOMessaging.MessageAdd2("No valid filetype defined, has to be XML or ACCDB or MDB. Filename has to have one of these extensions", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                End If
                            End If
                        End If
                    Else
                        ' Nothing selected counts as success.
                        isOK = True
                    End If

                Catch ex As Exception
                    ' Any error during selection, table building or XML writing lands here. The
                    ' transaction is still disposed in Finally.
                    isOK = False
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Fehler bei Ausführung von 'executeFunction'", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("Error while running 'executeFunction'", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                Finally
                    ' The transaction is disposed without a commit, which ends it; since every
                    ' object was opened ForRead, nothing in the drawing changes.
                    If Not objTR Is Nothing Then
                        objTR.Dispose()
                        objTR = Nothing
                    End If
                End Try

            Else
                ' Without activation nothing is selected or written. The message names the
                ' registered application and the assembly.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                isOK = False
            End If

        End With

        'Return
        executeFunction = isOK

    End Function

    ''' <summary>
    ''' Built on the first call to isToExport and reused until AttributeNames is set again.
    ''' </summary>
    Private pAttNameListWithWildChar As String() = Nothing
    ''' <summary>
    ''' Builds the pattern list on first use: pAttNames is upper-cased, commas become ";", and it is
    ''' split on ";". So "pos*, nr" gives "POS*" and " NR", and the leading space makes the second
    ''' entry fail to match "NR". Entries with * or ? are tested with Like, all others by exact
    ''' equality, and the first match ends the search.
    ''' </summary>
    Private Function isToExport(ByVal AttName As String) As Boolean

        isToExport = False

        'get defined attnames
        If pAttNameListWithWildChar Is Nothing Then _
            pAttNameListWithWildChar = pAttNames.ToUpper.Replace(",", ";").Split(";"c)

        'check wildchar or straight attname
        For Each pattName As String In pAttNameListWithWildChar
            If pattName.Contains("*") OrElse
            pattName.Contains("?") Then
                ' Both sides are upper case, so Like matches regardless of case: "POS_1" Like
                ' "POS*" is True, and "NR1" Like "NR?" is True.
                If AttName.ToUpper Like pattName Then
                    isToExport = True
                    Exit For
                End If
            Else
                ' Without wildcards the whole tag must equal the entry, so "NR" does not match
                ' "NR1".
                If AttName.ToUpper = pattName Then
                    isToExport = True
                    Exit For
                End If
            End If
        Next

    End Function
    ''' <summary>
    ''' Prepares the Access file so that it holds an empty table shaped like TB. If the file is
    ''' missing, it is created. If it exists, it is deleted first when killMdbBefore is set;
    ''' otherwise only the table of TB's name is dropped. The table is then built from TB's columns.
    ''' Returns False when the delete, the file creation or the table creation fails.
    ''' </summary>
    Private Function createMdbStructure(ByVal MdbFileName As String, killMdbBefore As Boolean, TB As DataTable) As Boolean

        createMdbStructure = True

        'ensure valid filename
        Dim mMDBFN As String = MdbFileName
        ' A name with neither ".mdb" nor ".accdb" gets ".mdb" appended, e.g. "C:\TEMP\PLAN"
        ' becomes "C:\TEMP\PLAN.mdb".
        If Not mMDBFN.ToUpper.EndsWith(".MDB") AndAlso
            Not mMDBFN.ToUpper.EndsWith(".ACCDB") Then mMDBFN &= ".mdb"

        Dim mCONNSTR As String = ""
        ' The provider choice matches executeFunction: ACE for ACCDB, Jet 4.0 with Engine Type 4
        ' for MDB.
        If mMDBFN.ToUpper.EndsWith("ACCDB") Then
            mCONNSTR = pOleDbConnStr & mMDBFN & ";"
        Else
            mCONNSTR = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mMDBFN & ";Jet OLEDB:Engine Type=4"
        End If

        ' delete file if desired
        If My.Computer.FileSystem.FileExists(mMDBFN) AndAlso
           killMdbBefore Then
            ' If the delete fails, the result is False, and the file is neither recreated nor
            ' cleared below. The table step further down still runs, because it only checks that
            ' the file exists.
            Try
                My.Computer.FileSystem.DeleteFile(mMDBFN)
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Existing Access-File can't be erased / Bestehende Access-Datei kann nicht gelöscht werden ('" & mMDBFN & "')", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                createMdbStructure = False
            End Try
        End If

        ' create file if not existing
        If createMdbStructure AndAlso
           Not My.Computer.FileSystem.FileExists(mMDBFN) Then

            ' Catalog.Create makes an empty database file from the connection string. A failure
            ' leaves the file missing, so the table step below is skipped.
            Dim mCAT As ADOX.Catalog = Nothing
            Try
                mCAT = New ADOX.Catalog
                mCAT.Create(mCONNSTR)
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Access-File can't be created (1) / Access-Datei kann nicht angelegt werden (1)" & vbCrLf & mMDBFN, ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                createMdbStructure = False
            Finally
                mCAT = Nothing
            End Try

        ElseIf createMdbStructure Then

            ' kill existing table
            Dim mConn As ADODB.Connection = Nothing
            Dim mCAT As ADOX.Catalog = Nothing
            ' The existing file is opened, and only the table whose name equals TB.TableName,
            ' ignoring case, is dropped. A failure here is reported but does not change the
            ' result. It then shows up when the table is appended below.
            Try
                mConn = New ADODB.Connection
                mConn.ConnectionString = mCONNSTR
                mConn.Open()
                mCAT = New ADOX.Catalog
                mCAT.ActiveConnection = mConn
                If Not mCAT.Tables Is Nothing AndAlso
                   mCAT.Tables.Count > 0 Then
                    For Each TBL As ADOX.Table In mCAT.Tables
                        ' Exit For is needed because deleting from the Tables collection while
                        ' iterating would disturb the loop; only one table can carry the name
                        ' anyway.
                        If TBL.Name.ToUpper = TB.TableName.ToUpper Then
                            mCAT.Tables.Delete(TBL.Name)
                            Exit For
                        End If
                    Next
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Access-File can't be created (2) / Access-Datei kann nicht angelegt werden (2)" & vbCrLf & mMDBFN, ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Finally
                mCAT = Nothing
                If Not mConn Is Nothing Then
                    Try
                        mConn.Close()
                    Catch ex As Exception 'exceptions just because of waiting for CLOSE-command from ADO
                    End Try
                    mConn = Nothing
                End If
            End Try

        End If

        ' create table(s)
        If My.Computer.FileSystem.FileExists(mMDBFN) Then

            ' add table
            Dim mConn As ADODB.Connection = Nothing
            ' A fresh connection and catalog are used for the new table, whichever branch ran
            ' above.
            Dim mCAT As ADOX.Catalog = Nothing
            Try
                mConn = New ADODB.Connection
                mConn.ConnectionString = mCONNSTR
                mConn.Open()

                mCAT = New ADOX.Catalog
                mCAT.ActiveConnection = mConn
                Dim mTBL As New ADOX.Table

                mTBL.Name = TB.TableName
                mTBL.ParentCatalog = mCAT

                For Each C As DataColumn In TB.Columns
                    Dim COL As New ADOX.Column
                    COL.ParentCatalog = mCAT
                    ' Dots are removed from the Access column name. executeFunction removes them
                    ' the same way when naming DataTable columns, which keeps the field lookups in
                    ' the insert loop matching.
                    COL.Name = C.ColumnName.Replace(".", "")
                    ' Every column is created nullable, so the insert loop may leave fields empty
                    ' for blocks that lack a given attribute.
                    COL.Attributes = ADOX.ColumnAttributesEnum.adColNullable + ADOX.ColumnAttributesEnum.adColFixed
                    ' The type is matched by full type name. String and any unlisted type become
                    ' text of 250 characters, Int32 becomes adInteger, and Double becomes
                    ' adDouble. Longer attribute text would exceed the column size.
                    Select Case C.DataType.FullName
                        Case GetType(String).FullName
                            COL.Type = ADOX.DataTypeEnum.adVarWChar
                            COL.DefinedSize = 250
                        Case GetType(Int32).FullName
                            COL.Type = ADOX.DataTypeEnum.adInteger
                            COL.Precision = 10
                        Case GetType(Int32).FullName
                            COL.Type = ADOX.DataTypeEnum.adInteger
                        Case GetType(Double).ToString
                            COL.Type = ADOX.DataTypeEnum.adDouble
                        Case Else
                            COL.Type = ADOX.DataTypeEnum.adVarWChar
                            COL.DefinedSize = 250
                    End Select
                    mTBL.Columns.Append(COL)
                Next C

                ' Appending the table to the catalog creates it in the file. An error here, such
                ' as a table left over because the drop failed, makes the result False.
                mCAT.Tables.Append(mTBL)
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Error accessing file: / Fehler bei Zugriff auf Datei: " & vbCrLf & mMDBFN, ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                createMdbStructure = False
            Finally
                mCAT = Nothing
                If Not mConn Is Nothing Then
                    Try
                        mConn.Close()
                    Catch ex As Exception 'exceptions just because of waiting for CLOSE-command from ADO
                    End Try
                    mConn = Nothing
                End If
            End Try

        End If

    End Function
    ''' <summary>
    ''' Removes every dot, e.g. "POS.NR.1" becomes "POSNR1". Other characters are kept.
    ''' </summary>
    Private Function getValidColumnName(ByVal ColName As String) As String
        getValidColumnName = ColName
        If getValidColumnName.Contains(".") Then getValidColumnName = getValidColumnName.Replace(".", "")
    End Function

#Region "Module Properties"
    <System.ComponentModel.Browsable(True),
     System.ComponentModel.DefaultValue("<DWGNAME>_BlockAttributes.xml"),
     System.ComponentModel.DisplayName("Export-FileName"),
    System.ComponentModel.Description("Name of File to export to." & vbCrLf &
                                     "ATTENTION: existing files will be overridden without a confirmation." & vbCrLf &
                                     "The extension for the file has to be either .XML or .MDB sein!" & vbCrLf &
                                     "In case of XML: to combile dwg-filename and object-datatable-name for the export-filename please use <DWGNAME> as replacement for the drawing filename, it will be then filled by the export function."),
    System.ComponentModel.Category("Function-Details")>
    Public Property ExportFileName() As String
        Get
            Return pFileName
        End Get
        Set(ByVal value As String)
            ' Blank or whitespace-only input is rejected with a message box, and the previous name
            ' is kept. Accepted names are trimmed.
            If value.Trim.Length > 0 Then
                pFileName = value.Trim
            Else
                MsgBox("Dateiname darf nicht leer sein")
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue("*"),
    System.ComponentModel.DisplayName("Block-LayerName(s)"),
    System.ComponentModel.Description("Name(s) of layers of blocks to work on (muliple names can be used (please use comma to separate them), WildChar * and ? are allowed)"),
    System.ComponentModel.Category("Function-Details")>
    Public Property BlockLayerNames() As String
        Get
            Return pBlockLayerNames
        End Get

        Set(ByVal value As String)
            ' Like the other setters, blank input leaves the old filter in place, and accepted
            ' values are trimmed.
            If value.Trim.Length > 0 Then
                pBlockLayerNames = value.Trim
            Else
                MsgBox("Das Feld für Block-LayerName(n) darf nicht leer sein")
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue("*"),
    System.ComponentModel.DisplayName("Block-Name(s)"),
    System.ComponentModel.Description("Name(s) of blocks to work on (muliple names can be used (please use comma to separate them), WildChar * and ? are allowed)"),
    System.ComponentModel.Category("Function-Details")>
    Public Property BlockNames() As String
        Get
            Return pBlockNames
        End Get
        Set(ByVal value As String)
            If value.Trim.Length > 0 Then
                pBlockNames = value.Trim
            Else
                MsgBox("Das Feld für BlockName(n) darf nicht leer sein")
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue("*"),
    System.ComponentModel.DisplayName("Attribut-Name(s)"),
    System.ComponentModel.Description("Name(s) of attributes to work on (muliple names can be used (please use comma to separate them), WildChar * and ? are allowed)"),
    System.ComponentModel.Category("Function-Details")>
    Public Property AttributeNames() As String
        Get
            Return pAttNames
        End Get
        Set(ByVal value As String)
            If value.Trim.Length > 0 Then
                pAttNames = value.Trim
                ' Clearing the cache makes isToExport rebuild its pattern list from the new value
                ' on its next call.
                pAttNameListWithWildChar = Nothing
            Else
                MsgBox("Das Feld für AttributName(n) darf nicht leer sein")
            End If
        End Set
    End Property
#End Region
End Class

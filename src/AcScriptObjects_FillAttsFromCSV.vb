' Fills the attribute values of selected block references from the rows of a delimited text file.
' Each block is matched to a row by the value of an ID attribute. The public properties hold the
' settings: which blocks to search, which file and ID column to read, the delimiter, an optional
' template block and whether unmatched columns become new attributes. executeFunction does all the
' work inside one transaction under a document lock. It reads the header, indexes the rows by ID,
' optionally inserts the template temporarily to copy missing attributes onto each matched block,
' writes column values by tag, and erases the template before committing. The remaining overrides
' supply localized names and descriptions.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.CBox.CBoxToolsCAD
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Marked serializable, so the private backing fields of the properties below are carried along
''' whenever an instance is serialized.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_FillAttsFromCSV
    Inherits CBoxBase

    ''' <summary>
    ''' German text is returned when the short language code starts with "DE" in any case, and
    ''' English otherwise. Every localized member in this class uses the same test.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute aus CSV befüllen"
            Else
                Return "Fill attributes from csv"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Puts the group name and a line break in front of the same text that
    ''' AcScriptItemDescriptionsLong returns, without that method's trailing line break.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return String.Concat(AcScriptItemGroupName, ": " + vbCrLf + "Befüllt Attribute aus einer CSV Datei(und erstellt fehlende von einem Vorlageblock)")
            Else
                Return String.Concat(AcScriptItemGroupName, ": " + vbCrLf + "Fills attributes from csv file and creates missing attributes from template")
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name comes from the shared constants, indexed by the numeric language
            ' code.
            Return CBoxConstants.CBoxGroupName_BLOCKATT(LanguageCodeAsInt)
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
                Return "Attribute aus CSV befüllen"
            Else
                Return "Fill attributes from csv"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the plain description followed by a CRLF.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim sRet As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            sRet = "Befüllt Attribute aus einer CSV Datei(und erstellt fehlende von einem Vorlageblock)"
            sRet &= vbCrLf
        Else
            sRet = "Fills attributes from csv file and creates missing attributes from template"
            sRet &= vbCrLf
        End If
        Return sRet
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "*"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-05-06"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2019-05-06"
        End Get
    End Property

    Sub New()

    End Sub

    ''' <summary>
    ''' Needs no preparation and reports success.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim bRet As Boolean = False
        Try
            bRet = True
        Catch ex As Exception

        End Try
        Return bRet
    End Function

#Region "Function Properties (public)"

    ''' <summary>
    ''' The default "*" is passed unchanged to the selection helper in executeFunction, together
    ''' with the layer filter below.
    ''' </summary>
    Private pSearchBlockname As String = "*"
    <Browsable(True), DisplayName("Such-Blockname")>
    <Description("Name of the block to fill the attributes" + vbCrLf + "Name des Blocks, dessen Attribute befüllt werden sollen")>
    <Category("Function-Details")>
    Public Property SearchBlockname() As String
        Get
            Return pSearchBlockname
        End Get
        Set(ByVal value As String)
            pSearchBlockname = value
        End Set
    End Property

    Private pSearchLayername As String = "*"
    <Browsable(True), DisplayName("Such-Blocklayer")>
    <Description("Layer of the block to fill the attributes" + vbCrLf + "Layer des Blocks, dessen Attribute befüllt werden sollen")>
    <Category("Function-Details")>
    Public Property SearchLayername() As String
        Get
            Return pSearchLayername
        End Get
        Set(ByVal value As String)
            pSearchLayername = value
        End Set
    End Property

    ''' <summary>
    ''' Tried first exactly as entered. If no file exists there, it is resolved against the
    ''' drawing's folder, so a bare name such as data.csv is looked up next to the drawing.
    ''' </summary>
    Private pcsvFile As String = ""
    <Browsable(True), DisplayName("CSV Datei")>
    <Description("Path to the csv File" + vbCrLf + "Pfad zur CSV Datei")>
    <Category("Function-Details")>
    Public Property csvFile() As String
        Get
            Return pcsvFile
        End Get
        Set(ByVal value As String)
            pcsvFile = value
        End Set
    End Property

    ''' <summary>
    ''' One-based: a value of 1 means the first field of each row.
    ''' </summary>
    Private pCSVFileIDColumn As Integer = 1
    <Browsable(True), DisplayName("ID Spalte")>
    <Description("Columnnumber containing the ID(starting with 1)" + vbCrLf + "Spaltennummer mit der ID(startet mit 1)")>
    <Category("Function-Details")>
    Public Property CSVFileIDColumn() As Integer
        Get
            Return pCSVFileIDColumn
        End Get
        Set(ByVal value As Integer)
            pCSVFileIDColumn = value
        End Set
    End Property

    ''' <summary>
    ''' Its value on each block is looked up among the row IDs. The SortedList's default string
    ''' comparer is case-sensitive, so "a7" does not match "A7".
    ''' </summary>
    Private pSearchBlkIDAttribute As String = "ID"
    <Browsable(True), DisplayName("ID Attribut")>
    <Description("Attribute containing the ID" + vbCrLf + "Attribut, welches die ID enthält")>
    <Category("Function-Details")>
    Public Property SearchBlkIDAttribute() As String
        Get
            Return pSearchBlkIDAttribute
        End Get
        Set(ByVal value As String)
            pSearchBlkIDAttribute = value
        End Set
    End Property

    ''' <summary>
    ''' Left empty, no attributes are copied from a template. Otherwise this block is inserted for
    ''' the duration of the run and erased again before commit.
    ''' </summary>
    Private pTemplateBlockname As String = ""
    <Browsable(True), DisplayName("Vorlageblock-Name")>
    <Description("Name of the block containg missing attributes" + vbCrLf + "Block, der fehlende Attribute beinhaltet")>
    <Category("Function-Details")>
    Public Property TemplateBlockname() As String
        Get
            Return pTemplateBlockname
        End Get
        Set(ByVal value As String)
            pTemplateBlockname = value
        End Set
    End Property

    ''' <summary>
    ''' "TAB" in any letter case becomes a tab character. Any other text, such as ";", is used
    ''' literally as the single delimiter string.
    ''' </summary>
    Private Function getDelimiter() As String
        Dim sRet As String = pDelimiter
        If pDelimiter.ToUpper = "TAB" Then sRet = vbTab
        Return sRet
    End Function

    Private pDelimiter As String = "TAB"
    <Browsable(True), DisplayName("Trennzeichen")>
    <Description("Separationcharcter(TAB, ;...)" + vbCrLf + "Trennzeichen (TAB , ; ")>
    <Category("Function-Details")>
    Public Property Delimiter() As String
        Get
            Return pDelimiter
        End Get
        Set(ByVal value As String)
            pDelimiter = value
        End Set
    End Property


    ''' <summary>
    ''' Takes effect only when GenerateAttsFromColumnLayer is also non-empty.
    ''' </summary>
    Private pGenerateAttsFromColumn As Boolean = False
    <Browsable(True), DisplayName("Attribute aus Spalten generieren")>
    <Description("Generate attributes for each column" + vbCrLf + "Generiert pro Spalte ein Attribut")>
    <Category("Function-Details")>
    Public Property GenerateAttsFromColumn() As Boolean
        Get
            Return pGenerateAttsFromColumn
        End Get
        Set(ByVal value As Boolean)
            pGenerateAttsFromColumn = value
        End Set
    End Property


    ''' <summary>
    ''' The cleaned column name is placed after this prefix and the result is uppercased. For
    ''' example, prefix "csv_" and column "Room No." give "Room_No" after cleaning, and then the tag
    ''' "CSV_ROOM_NO".
    ''' </summary>
    Private pGenerateAttsFromColumnPrefix As String = ""
    <Browsable(True), DisplayName("Attribute aus Spalten Präfix")>
    <Description("Prefix for the generated attributes" + vbCrLf + "Präfix für die neu generierten Attribute")>
    <Category("Function-Details")>
    Public Property GenerateAttsFromColumnPrefix() As String
        Get
            Return pGenerateAttsFromColumnPrefix
        End Get
        Set(ByVal value As String)
            pGenerateAttsFromColumnPrefix = value
        End Set
    End Property


    ''' <summary>
    ''' The layer is created or looked up through createLayer when an attribute is generated.
    ''' </summary>
    Private pGenerateAttsFromColumnLayer As String = ""
    <Browsable(True), DisplayName("Attribute aus Spalten Layer")>
    <Description("Layer for the generated attributes" + vbCrLf + "Layer für die generierten Attibute")>
    <Category("Function-Details")>
    Public Property GenerateAttsFromColumnLayer() As String
        Get
            Return pGenerateAttsFromColumnLayer
        End Get
        Set(ByVal value As String)
            pGenerateAttsFromColumnLayer = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns False only when an exception is caught. A missing file merely posts a message, the
    ''' empty transaction is still committed, and True is returned.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim bRet As Boolean = True
        Dim acTrans As Transaction = Nothing
        Dim acDocLock As DocumentLock = Nothing

        Try
            acTrans = AcadDoc.TransactionManager.StartTransaction
            acDocLock = AcadDoc.LockDocument
            ' Opened for write because the template block reference is inserted into model space.
            Dim acadModelSpace As BlockTableRecord = getModelSpace(acTrans, AcadDoc.Database, OpenMode.ForWrite)

            Dim fullPathFile As String = pcsvFile
            ' A relative name that does not resolve from the current directory falls back to the
            ' folder of the drawing file.
            If Not File.Exists(pcsvFile) Then
                fullPathFile = Path.Combine(Path.GetDirectoryName(AcadDoc.Name), pcsvFile)
            End If
            If File.Exists(fullPathFile) Then
                ' Read with the system default encoding, so the file's characters must be stored
                ' in that code page to appear correctly in attributes.
                Using CSVReader As New FileIO.TextFieldParser(fullPathFile, Encoding.Default)
                    CSVReader.SetDelimiters(New String() {getDelimiter()})
                    Dim csvLineNumber As Integer = 0
                    ' The first record is the header. Each non-empty name is mapped to its
                    ' zero-based field index. A repeated name makes Add throw, which ends the run
                    ' in the Catch with nothing committed.
                    Dim csvColumnNames As String() = CSVReader.ReadFields 'read the column names!
                    ' Keys are kept sorted, so columns are written to the attributes in
                    ' alphabetical order of their names, not in file order.
                    Dim csvColumnNamesList As New SortedList(Of String, Integer)
                    For i = 0 To csvColumnNames.Length - 1
                        If csvColumnNames(i) <> String.Empty Then
                            csvColumnNamesList.Add(csvColumnNames(i), i)
                        End If
                    Next

                    ' Rows are keyed by their ID field. Rows with an empty ID are ignored, and for
                    ' a repeated ID the first row wins: of "7;a" and "7;b", only "7;a" is kept.
                    Dim csvDataList As New SortedList(Of String, String())
                    Dim currentRow As String()
                    Do
                        currentRow = CSVReader.ReadFields
                        If currentRow IsNot Nothing Then
                            ' The one-based ID column becomes a zero-based index. A row with fewer
                            ' fields than that column has no ID.
                            Dim id As String = If(currentRow.Length >= pCSVFileIDColumn, currentRow(pCSVFileIDColumn - 1), "")
                            If id <> String.Empty Then
                                If Not csvDataList.ContainsKey(id) Then
                                    csvDataList.Add(key:=id, value:=currentRow)
                                End If
                            End If
                        End If
                    Loop Until currentRow Is Nothing

                    Dim brTemplateBlock As BlockReference = Nothing
                    If pTemplateBlockname <> String.Empty Then
                        ' Inserted at the origin with rotation 0 and scale 1, so its attribute
                        ' positions and rotations are effectively block-local. Transforming them
                        ' by a target's BlockTransform puts the copies at the matching place on
                        ' that target.
                        Dim objTemplateBlockInMs As ObjectId = insertBlockRef(pTemplateBlockname, acadModelSpace, New Point3d(0, 0, 0), 0, New Scale3d(1, 1, 1), Nothing, True, True, AcadDoc.Database, acTrans)
                        ' If the insert fails, the template step is skipped and the rest of the
                        ' run continues.
                        If objTemplateBlockInMs.IsValid Then
                            brTemplateBlock = acTrans.GetObject(objTemplateBlockInMs, OpenMode.ForWrite)
                        End If
                    End If

                    'SELECT Blocks
                    Dim ids As ObjectIdCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, acTrans, pSearchBlockname, pSearchLayername, False, False, "")
                    If ids IsNot Nothing AndAlso ids.Count > 0 Then
                        ' Opened for write because attributes may be appended and values changed.
                        Dim DBObjCollection As DBObjectCollection = DBObjectIDCollection_to_DBObjectCollection(ids, acTrans, OpenMode.ForWrite)

                        For Each objEnt As Entity In DBObjCollection
                            If TypeOf objEnt Is BlockReference Then
                                Dim brSourceBlock As BlockReference = objEnt
                                Dim idValue As String = BlockRefGetAttValue(acTrans, brSourceBlock.AttributeCollection, SearchBlkIDAttribute)

                                ' Blocks whose ID has no row are left untouched, so they get no
                                ' template attributes either.
                                If csvDataList.ContainsKey(idValue) Then
                                    'create missing attributes from template block:
                                    If brTemplateBlock IsNot Nothing Then
                                        ' Each template attribute whose tag is missing on the
                                        ' target is rebuilt as a new reference on that target,
                                        ' copying its layer, justification, rotation, color,
                                        ' height and text style.
                                        For Each objAttId As ObjectId In brTemplateBlock.AttributeCollection
                                            Dim attr As AttributeReference = acTrans.GetObject(objAttId, OpenMode.ForWrite)
                                            Dim foundAttr As AttributeReference = BlockRefGetAttRef(acTrans, brSourceBlock.AttributeCollection, attr.Tag, OpenMode.ForRead)
                                            If foundAttr Is Nothing Then
                                                Dim newPos As Point3d = attr.Position.TransformBy(brSourceBlock.BlockTransform)
                                                ' Created empty. It gets a value below if a column
                                                ' has the same name as its tag.
                                                Dim newAttrRef As New AttributeReference(newPos, "", attr.Tag, attr.TextStyleId)
                                                newAttrRef.Layer = attr.Layer
                                                newAttrRef.HorizontalMode = attr.HorizontalMode
                                                newAttrRef.VerticalMode = attr.VerticalMode
                                                ' The alignment point only matters for non-default
                                                ' justification. It is set after the modes are
                                                ' copied, so IsDefaultAlignment reflects them.
                                                If Not newAttrRef.IsDefaultAlignment Then newAttrRef.AlignmentPoint = attr.AlignmentPoint.TransformBy(brSourceBlock.BlockTransform)
                                                ' The template's rotation is relative to an
                                                ' unrotated insert, so the target's rotation is
                                                ' added: 0.5 rad on the template and 1 rad on the
                                                ' block give 1.5 rad.
                                                newAttrRef.Rotation = attr.Rotation + brSourceBlock.Rotation
                                                newAttrRef.Color = attr.Color
                                                newAttrRef.Height = attr.Height

                                                brSourceBlock.AttributeCollection.AppendAttribute(newAttrRef)
                                                ' Appending alone does not persist the object.
                                                ' Registering it with the transaction makes it part
                                                ' of the commit.
                                                acTrans.AddNewlyCreatedDBObject(newAttrRef, True)
                                            End If
                                        Next
                                    End If

                                    ' Each named column is written to the attribute whose tag
                                    ' equals the column name, using the value at that column's
                                    ' index in the matched row.
                                    For Each csvCol As String In csvColumnNamesList.Keys
                                        ' A row shorter than the header has no value for the
                                        ' columns past its end; those are skipped.
                                        If csvColumnNamesList(csvCol) >= csvDataList(idValue).Length Then Continue For
                                        ' If the value cannot be set under the column's own name,
                                        ' the column may be turned into a generated attribute
                                        ' instead.
                                        If Not BlockRefSetAttValue(acTrans, brSourceBlock.AttributeCollection, csvCol, csvDataList(idValue)(csvColumnNamesList(csvCol)), False, False) Then
                                            If pGenerateAttsFromColumn Then
                                                If pGenerateAttsFromColumnLayer <> String.Empty Then
                                                    ' Spaces become underscores, and semicolons, commas,
                                                    ' periods, dollar signs, exclamation marks and
                                                    ' backslashes are removed.
                                                    Dim attName As String = csvCol.Replace(" ", "_").Replace(";", "").Replace(",", "").Replace(".", "").Replace("$", "").Replace(";", "").Replace("!", "").Replace("\", "")
                                                    ' A tag generated by an earlier run is filled, not added again.
                                                    If BlockRefSetAttValue(acTrans, brSourceBlock.AttributeCollection, String.Concat(pGenerateAttsFromColumnPrefix, attName).ToUpper, csvDataList(idValue)(csvColumnNamesList(csvCol)), False, False) Then Continue For
                                                    ' Generated attributes sit at the block's insertion
                                                    ' point with height 0.1 on the configured layer.
                                                    ' Only the properties set here are given values.
                                                    Dim newAttr As New AttributeReference
                                                    newAttr.LayerId = createLayer(acTrans, AcadDoc.Database, pGenerateAttsFromColumnLayer, False)
                                                    newAttr.Tag = String.Concat(pGenerateAttsFromColumnPrefix, attName).ToUpper
                                                    newAttr.Position = brSourceBlock.Position
                                                    newAttr.Height = 0.1
                                                    newAttr.TextString = csvDataList(idValue)(csvColumnNamesList(csvCol))
                                                    brSourceBlock.AttributeCollection.AppendAttribute(newAttr)
                                                    acTrans.AddNewlyCreatedDBObject(newAttr, True)
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next

                    End If
                    ' Erased only after every block has been processed, because the template
                    ' supplies attribute definitions for all of them. If an exception occurs
                    ' earlier, the uncommitted transaction discards the insert as well.
                    If brTemplateBlock IsNot Nothing Then brTemplateBlock.Erase()
                End Using
            Else
                ' The message shows the path as entered, not the folder-resolved path that was
                ' also tried.
                TORTERIOTools.TORTERIOMessaging.MessageAdd(String.Concat("CSV Datei nicht gefunden(", pcsvFile, ")"), "FillAttsFromCSV", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.vbCritical)
            End If
            acTrans.Commit()

            bRet = True

        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Ausführung von 'executeFunction'", ex)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error while 'executeFunction'", ex)
            End If
            bRet = False
        Finally
            ' Disposing the transaction without a prior Commit aborts it, so an exception leaves
            ' the drawing unchanged. The lock is released afterwards.
            If acTrans IsNot Nothing Then acTrans.Dispose()
            If acDocLock IsNot Nothing Then acDocLock.Dispose()
        End Try
        Return bRet
    End Function

End Class

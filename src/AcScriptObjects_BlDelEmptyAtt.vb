' Erases block references whose configured attribute reads back as an empty value, as one
' configurable function item in the tool tree. The three browsable settings (block name filter,
' layer filter and attribute tag) are checked first. executeFunction then locks the document and
' collects matching references in one transaction, using a block-name lookup or, if that finds
' none, a dynamic-block lookup. Each reference whose attribute value compares equal to an empty
' string is erased. The remaining members supply the host with localized names, descriptions, a
' group and icons, choosing German text when the short language code starts with DE.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports System.ComponentModel

Imports TORTERIO.CBox_BASE
Imports TORTERIO.CBox_BASE.Stringtools
Imports TORTERIO.CBox_BASE.Constants
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.AcDiesel
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.ExtensionMethods


<Serializable()>
Public Class AcScriptObjects_BlDelEmptyAtt : Inherits CBoxBase

#Region "Define local functionvariables"
    ''' <summary>
    ''' Backing stores for the three browsable settings. Each starts as an empty string, which
    ''' executeFunction treats as not configured and rejects before it touches the drawing.
    ''' </summary>
    Private pOldBlockName As String = ""
    Private pOldLayerName As String = ""
    Private pAttributeToCheck As String = ""
#End Region

#Region "Define local function constructor"
    ''' <summary>
    ''' Loads the tree icons from embedded resources. A failed load is swallowed and leaves that
    ''' icon as Nothing rather than stopping construction.
    ''' </summary>
    Public Sub New()
        If pUserDef_FunctionTreeIconImageSmall Is Nothing Then
            Try
                pUserDef_FunctionTreeIconImageSmall = My.Resources.BlockInsReplace_16x16
            Catch ex As Exception
            End Try
        End If
        If pUserDef_FunctionTreeIconImageLarge Is Nothing Then
            Try
                pUserDef_FunctionTreeIconImageLarge = My.Resources.BlockInsReplace_32x32
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region
#Region "Define local function properties"
    Private pUserDef_FunctionTreeIconImageSmall As System.Drawing.Image = Nothing
    ''' <summary>
    ''' The setter stores the image locally and also passes it to the base class, so both hold the
    ''' same image. XmlIgnore keeps the image out of XML serialization.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.Xml.Serialization.XmlIgnore()>
    <System.ComponentModel.DisplayName("		Function Tree-IconImage small")>
    <System.ComponentModel.Description("Icon for function/node in tree")>
    <System.ComponentModel.Category("Global")>
    <System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageSmall() As System.Drawing.Image
        Get
            Return pUserDef_FunctionTreeIconImageSmall
        End Get
        Set(ByVal value As System.Drawing.Image)
            Dim oldValue As System.Drawing.Image = pUserDef_FunctionTreeIconImageSmall
            pUserDef_FunctionTreeIconImageSmall = value
            MyBase.UserDef_FunctionTreeIconImageSmall = value
        End Set
    End Property
    Private pUserDef_FunctionTreeIconImageLarge As System.Drawing.Image = Nothing
    ''' <summary>
    ''' Same pattern as the small icon: the value is stored locally, passed to the base class, and
    ''' excluded from XML serialization.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.Xml.Serialization.XmlIgnore()>
    <System.ComponentModel.DisplayName("		Function Tree-IconImage large")>
    <System.ComponentModel.Description("Icon for function/node in tree (preview in popup)")>
    <System.ComponentModel.Category("Global")>
    <System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageLarge() As System.Drawing.Image
        Get
            Return pUserDef_FunctionTreeIconImageLarge
        End Get
        Set(ByVal value As System.Drawing.Image)
            Dim oldValue As System.Drawing.Image = pUserDef_FunctionTreeIconImageLarge
            pUserDef_FunctionTreeIconImageLarge = value
            MyBase.UserDef_FunctionTreeIconImageLarge = value
        End Set
    End Property
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Case-insensitive prefix test, so codes such as de or DE-AT both select the German
            ' text, and any other code falls back to English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Blöcke löschen mit leerem Attribut"
            Else
                Return "Delete Block with empty attribute"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf & "Löscht alle Blöcke, bei denen ein bestimmtes Attribut leer oder nicht vorhanden ist"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Deletes all block with a defined attribute empty or missing"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The group label is looked up by the numeric language code, while the names and descriptions
    ''' here branch on the short code.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCK(LanguageCodeAsInt)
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
                Return "Blöcke löschen mit leerem Attribut"
            Else
                Return "Delete Block with empty attribute"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-01-23"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2019-01-23"
        End Get
    End Property
    ''' <summary>
    ''' Returns the same text as AcScriptItemDescription for the same language.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim ret As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Return AcScriptItemGroupName & ": " & vbCrLf & "Löscht alle Blöcke, bei denen ein bestimmtes Attribut leer oder nicht vorhanden ist"
        Else
            Return AcScriptItemGroupName & ": " & vbCrLf & "Deletes all block with a defined attribute empty or missing"
        End If
    End Function


    ''' <summary>
    ''' Needs no setup: the Try only sets the result to True, so the method reports success for any
    ''' Path.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim ret As Boolean = False

        Try

            ret = True
        Catch ex As Exception
        End Try

        Return ret
    End Function
#End Region

#Region "Define local function methods"
    ''' <summary>
    ''' Returns False without opening a transaction when a setting is missing. Otherwise it returns
    ''' True after the commit, or False if anything inside the Try throws.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        '--- Ergebnisstatus der Funktion.  
        Dim success As Boolean = True
        '-- Set Document- and Databaselock-placeholder
        Dim lock As DocumentLock = Nothing
        Dim trans As Transaction = Nothing

        '-- Validate current values in config
        If success AndAlso String.IsNullOrEmpty(OldBlockName) Then
            success = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein (gültiger) Blocknamenfilter definiert", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No (valid) filter for 'Blockname OLD' defined", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            End If
        End If

        If success AndAlso String.IsNullOrEmpty(OldLayerName) Then
            success = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein (gültiger) Layernamenfilter definiert", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No (valid) layername-filter defined", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            End If
        End If
        If success AndAlso String.IsNullOrEmpty(AttributeToCheck) Then
            success = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein zu prüfendes Attribut definiert", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No attribute to check defined", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            End If
        End If


        '--- Part I: Function
        If success Then
            ' Settings are saved before the lock is taken. The lock and transaction are created
            ' inside the Try so the Finally disposes whichever of them exists. Disposing the
            ' transaction without Commit discards every erase made so far.
            Try
                '--- SAVE SETTINGS
                My.Settings.Save()

                '-- DocumentLock
                lock = AcadDoc.LockDocument()
                '-- Start Transaction
                trans = AcadDoc.Database.TransactionManager.StartTransaction()

                '-- Define your Variables
                Dim objID As ObjectId = ObjectId.Null

                '-- Do Work and Read-/Write-Stuff

                Dim selSet As SelectionSet

                ' First lookup, by block name and layer filter, with the remaining Boolean and
                ' string arguments passed as fixed values.
                selSet = getSelectionSet_ByBlockNames(AcadDoc.Editor, OldBlockName, OldLayerName, True, False, "")

                Dim objs1 As DBObjectCollection = Nothing
                ' Objects from the name lookup are opened for write through the current
                ' transaction. The dynamic-block lookup is tried only when the first lookup
                ' returns Nothing or an empty set, so the two result sets are never combined.
                If Not selSet Is Nothing AndAlso selSet.Count > 0 Then
                    objs1 = SelectionSet_to_DBObjectCollection(selSet, trans, OpenMode.ForWrite)
                Else
                    Dim objIDs As ObjectIdCollection = getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, trans, OldBlockName, OldLayerName, True, False, "")
                    If Not objIDs Is Nothing AndAlso objIDs.Count > 0 Then
                        objs1 = New DBObjectCollection
                        ' Each id from the dynamic lookup is opened for write in the same
                        ' transaction, which lets the loop below erase it.
                        For Each dynObjID As ObjectId In objIDs
                            objs1.Add(trans.GetObject(dynObjID, OpenMode.ForWrite))
                        Next
                    End If
                End If
                Dim countERASED As Integer = 0
                ' If neither lookup finds anything, the loop is skipped and the empty transaction
                ' is still committed, so the function returns True with nothing erased.
                If Not objs1 Is Nothing AndAlso objs1.Count > 0 Then
                    ' For Each casts every collected object to BlockReference. A failed cast
                    ' throws into the Catch, where the uncommitted transaction is discarded along
                    ' with all erasures.
                    For Each br As BlockReference In objs1

                        countERASED = countERASED + 1
                        ' VB string equality treats Nothing as equal to String.Empty, so a Nothing
                        ' result also erases the reference. Any non-empty value, even a single
                        ' space, keeps it.
                        If BlockRefGetAttValue(trans, br.AttributeCollection, AttributeToCheck) = String.Empty Then
                            br.Erase()
                            countERASED = countERASED + 1
                        End If
                    Next

                End If
                ' One commit covers every erasure, so either all are kept or, after an exception
                ' before this point, none are.
                trans.Commit()
                success = True
            Catch ex As Exception
                ' The exception is passed to the message helper with a localized text, and the
                ' function then returns False.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim ersetzen von Blöcken", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error replacing bock(s)", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                End If
                success = False
            Finally
                '--- DISPOSE PLACEHOLDERS
                If Not trans Is Nothing Then
                    trans.Dispose()
                End If
                If Not lock Is Nothing Then
                    lock.Dispose()
                End If
            End Try
        End If
        Return success
    End Function
#End Region

#Region "Define local function ConfigBrowsables"
    ''' <summary>
    ''' Block-name filter, passed unchanged to both lookups. It must be non-empty or executeFunction
    ''' stops with a message.
    ''' </summary>
    <Browsable(True),
   DisplayName("Blockname OLD"),
   Description("Name of block to be replaced" & vbCrLf & _
               "Name des zu ersetzenden Blockes"),
   Category("Function-Details")>
    Public Property OldBlockName() As String
        Get
            Return pOldBlockName
        End Get
        Set(value As String)
            pOldBlockName = value
        End Set
    End Property

    ''' <summary>
    ''' Layer filter, passed to both lookups together with the block name. An empty value stops
    ''' executeFunction before any lookup.
    ''' </summary>
    <Browsable(True),
   DisplayName("Layerfilter"),
   Description("Layername(s) to find blocks for replacing." & vbCrLf & _
               "Layer auf dem der alte Block liegt."),
   Category("Function-Details")>
    Public Property OldLayerName() As String
        Get
            Return pOldLayerName
        End Get
        Set(value As String)
            pOldLayerName = value
        End Set
    End Property

    ''' <summary>
    ''' Tag of the attribute read from each reference. Its value, not whether the tag is present on
    ''' the block, is what the erase test compares.
    ''' </summary>
    <Browsable(True),
  DisplayName("Attribute 2 Check"),
  Description("Attribute to be checked" & vbCrLf & _
              "Attribut, welches auf Inhalt geprüft wird."),
  Category("Function-Details")>
    Public Property AttributeToCheck() As String
        Get
            Return pAttributeToCheck
        End Get
        Set(value As String)
            pAttributeToCheck = value
        End Set
    End Property

#End Region

End Class

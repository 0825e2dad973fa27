''' <summary>
''' Prompts for an entity nested inside block references and writes an indented report of that
''' entity and each block reference holding it to the command line. The class plugs into CBoxBase by
''' overriding its naming, grouping and activation members, and executeFunction does the work only
''' when IsActivated approves the executing assembly. The work runs in two guarded phases that share
''' one transaction: first the nested pick, then a report built by calling getParentItemDetails once
''' for the picked object and once per container, each time one level deeper. The transaction is
''' only disposed, never committed, since nothing is written.
''' </summary>
<System.Serializable()>
Public Class AcScriptObjects_CADBLOCK_EntityInBlockList
    Inherits CBoxBase
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' German text is chosen when the short language code begins with DE in any letter
            ' case, such as de or DE-AT, and every other language gets the English fallback; the
            ' other texts in this class use the same test.
            If CBoxBase.LanguageCodeShort().ToUpper().StartsWith("DE") Then
                Return "Entity-in-Block Liste"
            End If
            'if language fallback
            Return "Entity-in-block list"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort().ToUpper().StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Gibt eine Liste den übergeordneten Blöcken zu einem selektierten Element aus."
            End If
            'if language fallback
            Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Lists block references of an entity (to select) inside the block."
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group label comes from a shared table indexed by the integer language code, not
            ' from the DE prefix test.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCK(CBoxBase.LanguageCodeAsInt())
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort().ToUpper().StartsWith("DE") Then
                Return "Entity-in-Block Liste"
            End If
            'if language fallback
            Return "Entity-in-block list"
        End Get
    End Property
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim localInfo As String = ""
        If CBoxBase.LanguageCodeShort().ToUpper().StartsWith("DE") Then
            localInfo = "Diese Funktion fragt nach einem Element innerhalb eines Blocks und retourniert die übergeordnete Blockstruktur."
        Else
            localInfo = "This function lets the user select an entity inside a block and returns the blocks this entity belongs to."
        End If
        Return localInfo
    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "*"  'any company
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-10-02"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2019-10-02"
        End Get
    End Property
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim retbool As Boolean = False
        Try
            ' No setup is needed, so this always reports success.
            retbool = True
        Catch ex As Exception
        End Try
        Return retbool
    End Function

    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim bContinue As Boolean = True
        ' If activation fails, no prompt is shown and False is returned after the not-activated
        ' message.
        If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then 'is activated
            Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Dim idSelected As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
            Dim idContainers As Autodesk.AutoCAD.DatabaseServices.ObjectId() = Nothing
            Dim RetStr As String = ""
            If bContinue Then
                Try
                    ' The transaction is started before the prompt so the second phase can open
                    ' the picked object and its containers inside it; if starting it throws, the
                    ' catch below stops the function.
                    TrAct = AcadDoc.Database.TransactionManager.StartTransaction
                    '---
                    Dim PlSelectedEnt_BlockRef As Autodesk.AutoCAD.EditorInput.PromptNestedEntityResult
                    Dim strQuery As String = ""
                    If CBoxBase.LanguageCodeShort.ToUpper().StartsWith("DE") Then
                        strQuery = "Element in Block wählen: "
                    Else
                        strQuery = "Select entity inside a block: "
                    End If
                    PlSelectedEnt_BlockRef = AcadDoc.Editor.GetNestedEntity(strQuery)
                    ' A cancelled or failed prompt, or an invalid id, ends the function with a
                    ' message. An entity that sits directly in a space is accepted; its container
                    ' list is then empty and the report has a single line.
                    If Not PlSelectedEnt_BlockRef Is Nothing AndAlso PlSelectedEnt_BlockRef.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK AndAlso PlSelectedEnt_BlockRef.ObjectId.IsValid Then
                        idSelected = PlSelectedEnt_BlockRef.ObjectId
                        ' GetContainers gives the block references holding the picked entity,
                        ' innermost first, so the loop below walks outward.
                        idContainers = PlSelectedEnt_BlockRef.GetContainers
                    Else
                        If CBoxBase.LanguageCodeShort().ToUpper().StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Block gewählt, Funktion abgebrochen.")
                        Else 'fallback lang
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No block selected, function cancelled.")
                        End If
                        bContinue = False
                    End If
                    '---
                Catch ex As Exception
                    If CBoxBase.LanguageCodeShort().ToUpper().StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Blockauswahl, Funktion abgebrochen.")
                    Else 'fallback lang
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error select a block insertion, function cancelled.")
                    End If
                    bContinue = False
                End Try
            End If
            If bContinue Then
                Try
                    ' Depth 1 marks the picked entity and each container gets the next depth, so
                    ' with two containers the lines carry 2, 4 and 6 dashes.
                    Dim DepthCounter As Integer = 1
                    Dim ObjAct As Autodesk.AutoCAD.DatabaseServices.DBObject = TrAct.GetObject(idSelected, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    getParentItemDetails(ObjAct, TrAct, DepthCounter, RetStr)
                    DepthCounter += 1
                    For Each idFromIdList As Autodesk.AutoCAD.DatabaseServices.ObjectId In idContainers
                        ObjAct = TrAct.GetObject(idFromIdList, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                        getParentItemDetails(ObjAct, TrAct, DepthCounter, RetStr)
                        DepthCounter += 1
                    Next
                    ' RetStr is sent only after every line is built, so an error on any container
                    ' discards the whole report and shows the error message instead.
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(RetStr, True, True, True)
                Catch ex As Exception
                    If CBoxBase.LanguageCodeShort().ToUpper().StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung der Blockdefinition/Blockeinfügung.", ex)
                    Else 'fallback lang
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating blockdefinítion/inserting block.", ex)
                    End If
                    bContinue = False
                End Try
            End If
            ' Disposing without a commit ends the read-only transaction; this runs whether or not
            ' the earlier phases failed.
            Try
                If Not TrAct Is Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            Catch ex As Exception
            End Try
        Else    'not activated
            If CBoxBase.LanguageCodeShort().ToUpper().StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            Else 'fallback lang
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            End If
            bContinue = False
        End If
        Return bContinue
    End Function
#Region "PRIVATE HELPER"
    Private Const splitChar As String = " * "
    ''' <summary>
    ''' Appends one line to RetStr describing DBObj, indented by Depth pairs of dashes, so Space(3)
    ''' becomes six dashes. Block references show their block name and get an -XREF tag when their
    ''' definition comes from an attached or overlaid external reference; other entities show type,
    ''' layer and color; non-entity objects show only their type name. RetStr is the only argument
    ''' changed.
    ''' </summary>
    Private Sub getParentItemDetails(ByRef DBObj As Autodesk.AutoCAD.DatabaseServices.DBObject, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal Depth As Integer, ByRef RetStr As String)
        If TypeOf (DBObj) Is Autodesk.AutoCAD.DatabaseServices.BlockReference Then
            Dim BR As Autodesk.AutoCAD.DatabaseServices.BlockReference = DBObj
            ' The definition is opened only to learn whether the reference points into an external
            ' reference.
            Dim BTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TrAct.GetObject(BR.BlockTableRecord, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
            If BTR.IsFromExternalReference OrElse BTR.IsFromOverlayReference Then
                RetStr &= vbNewLine & Space(Depth).Replace(" ", "--") & BR.GetType().Name & "-XREF (" & BR.Name & ")" & splitChar & BR.Layer & splitChar & BR.Color.ToString
            Else
                RetStr &= vbNewLine & Space(Depth).Replace(" ", "--") & BR.GetType().Name & "(" & BR.Name & ")" & splitChar & BR.Layer & splitChar & BR.Color.ToString
            End If
        ElseIf TypeOf (DBObj) Is Autodesk.AutoCAD.DatabaseServices.Entity Then
            Dim EntAct As Autodesk.AutoCAD.DatabaseServices.Entity = DBObj
            RetStr &= vbNewLine & Space(Depth).Replace(" ", "--") & EntAct.GetType().Name & splitChar & EntAct.Layer & splitChar & EntAct.Color.ToString
        Else
            RetStr &= vbNewLine & Space(Depth).Replace(" ", "--") & DBObj.GetType().Name
        End If
    End Sub
#End Region
End Class

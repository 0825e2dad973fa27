' Reorders model-space entities in the draw-order table by layer. One ';'-separated list of layer
' patterns is raised to the top and another is lowered to the bottom, each in list order, and
' layers in neither list keep their place. executeFunction works only when IsActivated accepts
' this assembly and at least one list is set. It then locks the document, opens the model space's
' DrawOrderTable for write inside a transaction, selects the entities matching each pattern
' through getSelectionSet and moves them with MoveToTop or MoveToBottom. The top list is applied
' before the bottom list, and the editor is regenerated at the end so the new order appears on
' screen.
Imports System.Reflection
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

''' <summary>
''' A CBoxBase function object whose two list fields, set through the property grid, drive
''' executeFunction. The overridden read-only members only supply localized labels, help text and
''' fixed date strings.
''' </summary>
<System.Serializable()> _
Public Class AcScriptObjects_DrawOrderByLayer
    Inherits CBoxBase

    ''' <summary>
    ''' Patterns to raise, where the first entry ends topmost. The setter stores the value trimmed.
    ''' </summary>
    Private pLayerList_toTop As String = ""
    ''' <summary>
    ''' Patterns to lower, where the first entry ends bottommost. The setter stores the value
    ''' trimmed.
    ''' </summary>
    Private pLayerList_toBottom As String = ""

#Region "Class-Properties"
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Zeichnungsreihenfolge über Layer"
            Else
                Return "Draworder by Layer"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & _
                       "Zeichnungsreihenfolge über Layer"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & _
                       "Draworder by Layer"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Zeichnungsreihenfolge über Layer"
            Else
                Return "Draworder by Layer"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strLong As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            strLong = "Diese Funktion ordnet die Zeichnungsreihenfolge über Liste der Layer."
            strLong &= vbNewLine & "Es gibt 2 Layerlisten, eine für 'Objekte nach oben' und eine zweite für 'Objekte nach unten', Layer, die in keiner Liste enthalten sind, bleiben unberührt."
            strLong &= vbNewLine & ""
            strLong &= vbNewLine & "Diese Funktion wirkt nur im Modellbereich"
        Else
            strLong = "This function sets the draworder of objects defined by list of layernames."
            strLong &= vbNewLine & "There are 2 lists of layernames, one for 'objects to top' and a second list for 'objects to bottom', layer-names not included in any of these both lists stay untouched."
            strLong &= vbNewLine & ""
            strLong &= vbNewLine & "This function is only designed to work in model-space"
        End If
        Return strLong
    End Function

    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2019-08-20"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2019-08-20"
        End Get
    End Property
#End Region

#Region "CBoxModul initialisation features"
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim blnReturn As Boolean = False
        Try
            blnReturn = True
        Catch ex As Exception
        End Try

        Return blnReturn
    End Function

#Region "Main-Function"
    ''' <summary>
    ''' Returns False when the module is not activated, when both lists are empty, when the
    ''' draw-order table cannot be opened, or when an exception occurs during the moves.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim ret As Boolean = True

        ' The module must pass IsActivated for the running assembly. Otherwise nothing is opened,
        ' and the Else branch reports the registered app name and the assembly name.
        If Me.IsActivated(Assembly.GetExecutingAssembly) Then
            'check if no function-parameters are set
            If String.IsNullOrEmpty(pLayerList_toTop) AndAlso String.IsNullOrEmpty(pLayerList_toBottom) Then
                ' The setters trim both lists, so whitespace-only input counts as empty and the
                ' function stops before locking the document.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Layernamen definiert, Funktion abgebrochen", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrorFatal, False, Nothing)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("no layer-names defined, function cancelled.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrorFatal, False, Nothing)
                End If
                ret = False
            End If
            'modify draw-order if at least one sort-criteria is given
            If ret Then
                Dim actransact As Transaction = Nothing
                Dim objDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Try
                    ' The lock comes before the transaction, and Finally releases them in reverse
                    ' order: the transaction first, then the lock.
                    objDocLock = AcadDoc.LockDocument()
                    actransact = AcadDoc.Database.TransactionManager.StartTransaction
                    ' Model space is opened only for reading, to get DrawOrderTableId. The
                    ' draw-order table itself is opened for write below.
                    Dim btrModelspace As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(actransact, AcadDoc.Database, OpenMode.ForRead)
                    Dim DrawOrdTb As DrawOrderTable = Nothing
                    Try
                        ' Opening the table has its own Try so this failure gets a message with
                        ' the user hint. Setting ret to False then skips both lists and the
                        ' commit.
                        DrawOrdTb = TryCast(actransact.GetObject(btrModelspace.DrawOrderTableId, OpenMode.ForWrite), DrawOrderTable)
                    Catch ex As Exception
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zugriff auf DrawOrderTable. Bitte einmal in der Zeichnung ein Objekt manuell in der Zeichnungsreihenfolge ändern, dann _REGEN und nachfolgend diese Funktion neu starten.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrorFatal, False, Nothing)
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error accessing draworder-table. Please use command _DRAWORDER one time with any of the objects, then run _REGEN and start this function again.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrorFatal, False, Nothing)
                        End If
                        ret = False
                    End Try
                    If ret Then
                        'Set layers to move to top:
                        If Not String.IsNullOrEmpty(pLayerList_toTop) Then
                            ' Both separators are accepted: ';' is turned into ',' and the string
                            ' is split on ','. For example, "Walls;Doors,Text" gives Walls, Doors
                            ' and Text.
                            Dim strLayersTop() As String = pLayerList_toTop.Replace(";", ",").Split(","c)
                            Dim intLTtop As Integer = strLayersTop.GetUpperBound(0)
                            Dim intLTlow As Integer = strLayersTop.GetLowerBound(0)
                            ' The list is walked from last to first because each MoveToTop places
                            ' its set above everything moved before it. For "A;B;C", C goes to the
                            ' top first, then B above C, then A above both, so A ends topmost.
                            For indexSortP As Integer = intLTtop To intLTlow Step -1
                                ' Each pattern is selected on its own so its entities keep their
                                ' own rank. True sits in the position where DelByLayer passes its
                                ' model-space switch, which matches the model-space table being
                                ' edited.
                                Dim sset As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, strLayersTop(indexSortP), True, False, "")
                                If Not sset Is Nothing Then
                                    If sset.GetObjectIds.Length > 0 Then
                                        ' MoveToTop takes an ObjectIdCollection, so the
                                        ' selection's id array is wrapped first. A null or empty
                                        ' selection is skipped.
                                        Dim tmpObjids2 As New ObjectIdCollection(sset.GetObjectIds)
                                        DrawOrdTb.MoveToTop(tmpObjids2)
                                    End If
                                End If
                            Next indexSortP
                        End If
                        'Set layers to move to bottom:
                        If Not String.IsNullOrEmpty(pLayerList_toBottom) Then
                            ' The bottom moves run after all top moves, so an entity that matches
                            ' patterns in both lists ends at the bottom.
                            Dim strLayersBottom() As String = pLayerList_toBottom.Replace(";", ",").Split(","c)
                            Dim intLTtop As Integer = strLayersBottom.GetUpperBound(0)
                            Dim intLTlow As Integer = strLayersBottom.GetLowerBound(0)
                            ' This is the same reverse walk with MoveToBottom. For "A;B;C", C
                            ' drops to the bottom, then B below it, then A below both, so the
                            ' first entry ends bottommost.
                            For indexSortP As Integer = intLTtop To intLTlow Step -1
                                Dim sset As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, strLayersBottom(indexSortP), True, False, "")
                                If Not sset Is Nothing Then
                                    If sset.GetObjectIds.Length > 0 Then
                                        Dim tmpObjids2 As New ObjectIdCollection(sset.GetObjectIds)
                                        DrawOrdTb.MoveToBottom(tmpObjids2)
                                    End If
                                End If
                            Next indexSortP
                        End If
                    End If
                    ' Commits only when the table was opened. Otherwise Dispose in Finally throws
                    ' the transaction away without changes.
                    If ret Then actransact.Commit()
                Catch ex As Exception
                    ' An exception during the moves arrives here before Commit, so all reordering
                    ' from this run is rolled back when the transaction is disposed.
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Einstellung der Zeichnungsreihenfolge.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrorFatal, False, Nothing)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error assigning draworder.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrorFatal, False, Nothing)
                    End If
                    ret = False
                Finally
                    If actransact IsNot Nothing Then
                        actransact.Dispose()
                        actransact = Nothing
                    End If
                    If objDocLock IsNot Nothing Then
                        objDocLock.Dispose()
                    End If
                    ' Regen runs on every path through the Try, after the lock has been released,
                    ' so the screen shows the committed order. When nothing was committed it
                    ' simply redraws the unchanged drawing.
                    AcadDoc.Editor.Regen()
                End Try
            End If
        Else
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrorFatal, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrorFatal, False, Nothing)
            End If
            ret = False
        End If

        Return ret
    End Function

#End Region
#End Region

#Region "Optional Function Parameter-collection"
    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Layernames - to top"), System.ComponentModel.Description("Layer-names to move to top, in the order of this list (first layer-name topmost), items separated by ';' (wildchars allowed)." & vbNewLine & "Layernamen für die Zeichnungsreihenfolge (erster Layer in Liste liegt dann zu oberst), Mehrfachangaben durch ';' getrennt (wildchar allowed)."), System.ComponentModel.Category("Function-Details"), System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property Layernames_toTop() As String
        Get
            Return pLayerList_toTop
        End Get
        Set(ByVal Value As String)
            ' Trimmed on set so blank input reads as empty in executeFunction. Spaces next to a
            ' separator inside the list are kept and become part of the neighbouring pattern.
            pLayerList_toTop = Value.Trim
        End Set
    End Property

    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Layernames - to bottom"), System.ComponentModel.Description("Layer-names to move to bottom, in the order of this list (first layer-name bottommost), items separated by ';' (wildchars allowed)." & vbNewLine & "Layernamen für die Zeichnungsreihenfolge (erster Layer in Liste liegt dann zu oberst), Mehrfachangaben durch ';' getrennt (wildchar allowed)."), System.ComponentModel.Category("Function-Details"), System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property Layernames_toBottom() As String
        Get
            Return pLayerList_toBottom
        End Get
        Set(ByVal Value As String)
            ' Trimmed on set for the same empty check. Any error in the list only shows up when
            ' executeFunction selects by each pattern.
            pLayerList_toBottom = Value.Trim
        End Set
    End Property

#End Region
End Class

' Builds an AutoCAD selection from an ssget-style filter string and passes it on to the next
' command. executeFunction runs in fixed stages, each guarded by bRet. It rejects an empty filter,
' has getSSgetFilter parse the text into typed pairs, and widens every name pair (code 2) with the
' anonymous names of matching block references. It then runs Editor.SelectAll with the result,
' optionally keeps only entities in the current space on thawed layers, and sets or extends the
' selection through SelectionSetHelper and the implied selection. SSGetFilterStr, SSGetClearBefore
' and SSGetVisibleObjectsOnly carry every setting from the property grid into a run.
Imports System.ComponentModel
Imports System.ComponentModel.DefaultValueAttribute

Imports System.Reflection.Assembly
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime.DisposableWrapper

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices.HostApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices.OpenMode
Imports Autodesk.AutoCAD.Geometry.Point3d
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' Marked Serializable, so the three settings held in the private fields can be written out with
''' the instance.
''' </summary>
<Serializable()> Public Class AcScriptObjects_GetSelection : Inherits TORTERIO.CBox.CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Upper-cased short language codes starting with "DE" get German text; any other code
            ' gets English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Selektion bilden"
            Else
                Return "Selection create"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & Chr(13) & Chr(10) &
                       "Selektion bilden"
            Else
                Return AcScriptItemGroupName & ": " & Chr(13) & Chr(10) &
                       "Selection create"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Selektion bilden"
            Else
                Return "Selection create"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The long help joins its lines with CR LF pairs and shows a sample filter in the same pair
    ''' syntax that getSSgetFilter parses.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim liRet As String

        liRet = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            liRet = "Diese Funktion erzeugt eine Selektion basierend auf Eigenschaften " & _
                    "und stellt dieses SelectionSet für den nächsten Befehl zur Verfügung."
            liRet += Chr(13) & Chr(10)
            liRet += Chr(13) & Chr(10) & "Als Filterstring wird gleicher Syntax verwendet, wie LISP über das Statement"
            liRet += Chr(13) & Chr(10) & "(entget (car (entsel)))"
            liRet += Chr(13) & Chr(10) & _
                     "die Objektinformationen retourniert, z.B. wird mit diesem Filter:"
            liRet += Chr(13) & Chr(10) & "(0 . ""*LINE*"")(8 . ""0,1,2"")"
            liRet += Chr(13) & Chr(10) & _
                     "alles selektiert, was als Objektname 'LINE' entält und auf Layer 0 oder 1 oder 2 liegt."
        Else
            liRet = "This function creates a selection-set and makes this " & _
                    "available for the next function."
            liRet += Chr(13) & Chr(10)
            liRet += Chr(13) & Chr(10) & "The filter-string is the same as this LISP statement returns from a selected object:"
            liRet += Chr(13) & Chr(10) & "(entget (car (entsel)))"
            liRet += Chr(13) & Chr(10) & "E.g. setting the filter to that string:"
            liRet += Chr(13) & Chr(10) & "(0 . ""*LINE*"")(8 . ""0,1,2"")"
            liRet += Chr(13) & Chr(10) & "means: select everything that contains 'LINE' in the objectname " & _
                     "(like LINE, POLYLINE, 3DPOLYLINE, LWPOLYLINE) staying on Layer 0 or 1 or 2."
        End If

        Return liRet
    End Function

    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2019-01-07"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2020-04-06"
        End Get
    End Property

    ''' <summary>
    ''' No statement in the Try can fail, so this always returns True and the path is ignored.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bRet As Boolean

        bRet = False
        Try
            bRet = True
        Catch ex As Exception
            'Ignore
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Returns True when SelectAll found at least one match, even if the visibility stage then
    ''' keeps none. An inactive module, an empty filter, a parse error, no match or a selection
    ''' error all give False with a message.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim bRet As Boolean = True

        'Entry-Point der primär einzubettenden Funktaion
        If IsActivated(GetExecutingAssembly) Then
            'Type-Selection ok:
            '==================

            'Filters prüfen:
            '---------------
            If bRet Then
                ' An empty or missing filter stops the function here, before any document lock or
                ' transaction is taken.
                If String.IsNullOrEmpty(pSSGetFilterStr) Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Filter angegeben, Funktion abgebrochen.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("No filter defined, function cancelled.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If
                    bRet = False
                End If
            End If

            ' ResBuf is filled in the parse stage and read again in the selection stage, so the
            ' selection stage runs only if bRet is still True after parsing.
            Dim ResBuf As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = Nothing

            If bRet Then
                Dim docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Dim Trans_Local As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

                Try
                    Dim resBuf_filter As Autodesk.AutoCAD.DatabaseServices.ResultBuffer
                    ' Any parse failure, including a group code that is not a number, throws here
                    ' and lands in the Catch below.
                    resBuf_filter = getSSgetFilter()
                    ResBuf = New Autodesk.AutoCAD.DatabaseServices.ResultBuffer

                    'resBuf_filter
                    For Each rb As Autodesk.AutoCAD.DatabaseServices.TypedValue In resBuf_filter
                        ' Group code 2 is the name pair, which for inserts is the block name; its
                        ' text is widened so that references to anonymous copies of that block,
                        ' whose names start with "*", also match.
                        If rb.TypeCode = 2 Then
                            'Erweiterung um Inserts von Blocknamen:
                            Dim str As String
                            str = rb.Value.ToString

                            ' The lock and transaction are opened lazily at the first name pair
                            ' and disposed in the Finally before selecting, so filters without
                            ' code 2 never lock the document.
                            If Trans_Local Is Nothing Then
                                docLock = AcadDoc.LockDocument
                                Trans_Local = AcadDoc.Database.TransactionManager.StartTransaction
                            End If
                            Dim blIDc As ObjectIdCollection
                            ' The pair's text is passed exactly as written, so a wildcard or comma
                            ' list reaches the helper unchanged.
                            blIDc = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockRefsByName(Trans_Local, AcadDoc.Database, rb.Value.ToString)
                            If Not blIDc Is Nothing Then
                                If blIDc.Count > 0 Then
                                    For Each br In blIDc
                                        Dim br_id As ObjectId
                                        br_id = br
                                        Dim br_co As Autodesk.AutoCAD.DatabaseServices.BlockReference
                                        br_co = Trans_Local.GetObject(br_id, ForRead)
                                        ' Each anonymous name is appended after a back quote,
                                        ' which makes its leading "*" literal in the wildcard
                                        ' match. Example: "DOOR" with two references named "*U12"
                                        ' becomes "DOOR,`*U12,`*U12"; one entry is added per
                                        ' reference, so names can repeat.
                                        If br_co.Name.StartsWith("*") Then
                                            str += ",`" & br_co.Name
                                        End If
                                    Next
                                End If
                            End If

                            'Add new string:
                            rb = New Autodesk.AutoCAD.DatabaseServices.TypedValue(2, str)

                        End If

                        ' Pairs with other codes are copied unchanged, while a name pair arrives
                        ' here already replaced by a new pair carrying the widened text.
                        ResBuf.Add(rb)
                    Next

                Catch ex As Exception
                    ' Every exception in this stage, whether from the parser or from reading block
                    ' references, is reported as a filter syntax error.
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Syntax-Fehler in Filter (Anführungszeichen oder Klammern), Funktion abgebrochen.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Syntax error in Filter (quotes or parantheses), function cancelled.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If

                    bRet = False
                Finally
                    ' The transaction is disposed before the lock is released, the reverse of the
                    ' order in which they were opened.
                    If Trans_Local IsNot Nothing Then
                        Trans_Local.Dispose()
                        Trans_Local = Nothing
                    End If
                    If Not docLock Is Nothing Then
                        docLock.Dispose()
                        docLock = Nothing
                    End If
                End Try
            End If

            If bRet Then
                Try
                    Dim SelFil As Autodesk.AutoCAD.EditorInput.SelectionFilter
                    ' The filter is built from the collected pairs in their original order.
                    SelFil = New Autodesk.AutoCAD.EditorInput.SelectionFilter(ResBuf.AsArray())

                    Dim objSelResult As Autodesk.AutoCAD.EditorInput.PromptSelectionResult
                    ' SelectAll searches the whole drawing without prompting, including other
                    ' spaces and frozen layers; the optional visibility stage below narrows the
                    ' result.
                    objSelResult = AcadDoc.Editor.SelectAll(SelFil)

                    ' A cancelled or empty result falls through to the no-match branch.
                    If Not objSelResult Is Nothing AndAlso objSelResult.Status = PromptStatus.OK AndAlso
                       Not objSelResult.Value Is Nothing AndAlso objSelResult.Value.GetObjectIds.Length > 0 Then

                        Dim arr_ResultOids() As Autodesk.AutoCAD.DatabaseServices.ObjectId = Nothing
                        ' Example: with model space current and layer F frozen, a match on layer 0
                        ' in model space is kept, while a match on F or in a paper space layout is
                        ' dropped.
                        If pSSGetVisibleObjectsOnly Then
                            'Only Objects on thawed Layer and in current space selected!
                            'Only Objects in current space can be selected
                            'Only Objects on thawed layer can be selected
                            Dim col_ResultOids As New ObjectIdCollection
                            Dim ACT As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                            Try
                                ACT = AcadDoc.Database.TransactionManager.StartTransaction
                                Dim objIDc_Layers_thawed As New ObjectIdCollection
                                ' The first pass collects the ids of every valid, non-erased layer
                                ' that is not frozen.
                                For Each ident In CType(ACT.GetObject(AcadDoc.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.LayerTable)
                                    If ident.IsValid AndAlso Not ident.IsErased Then
                                        With CType(ACT.GetObject(ident, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.LayerTableRecord)
                                            If Not .IsFrozen Then
                                                objIDc_Layers_thawed.Add(ident)
                                            End If
                                        End With
                                    End If
                                Next

                                ' CurrentSpaceId is the block of the active space, so an entity
                                ' stays only if its owner equals it.
                                Dim blockSpaceID As Autodesk.AutoCAD.DatabaseServices.ObjectId = AcadDoc.Database.CurrentSpaceId
                                For Each oid As Autodesk.AutoCAD.DatabaseServices.ObjectId In objSelResult.Value.GetObjectIds
                                    If oid.IsValid AndAlso Not oid.IsErased Then
                                        Dim ent As Autodesk.AutoCAD.DatabaseServices.Entity = TryCast(ACT.GetObject(oid, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Entity)
                                        If ent IsNot Nothing AndAlso ent.OwnerId.Equals(blockSpaceID) AndAlso
                                            objIDc_Layers_thawed.Contains(ent.LayerId) Then
                                            col_ResultOids.Add(oid)
                                        End If
                                    End If
                                Next
                                ' With no kept ids this resizes to upper bound -1, which gives an
                                ' empty array, so the implied selection below is skipped and the
                                ' message reports 0.
                                ReDim arr_ResultOids(col_ResultOids.Count - 1)
                                col_ResultOids.CopyTo(arr_ResultOids, 0)
                            Catch ex As Exception
                                'Ignore
                            Finally
                                If ACT IsNot Nothing Then
                                    ACT.Dispose()
                                    ACT = Nothing
                                End If
                            End Try
                        Else
                            ' Without the visibility option, every id that SelectAll returned is
                            ' used as is.
                            arr_ResultOids = objSelResult.Value.GetObjectIds
                        End If

                        'Selection Set füllen:
                        If pSSGetClearBefore Then
                            'Set current selection
                            SelectionSetHelper.CBoxSelection_SET(arr_ResultOids)
                        Else
                            'Add to current selection (wenn ja, dann kein Clear_Selection statt finden):
                            SelectionSetHelper.CBoxSelection_ADD(arr_ResultOids)
                        End If
                        ' The implied selection is the pick-first set that the next command picks
                        ' up; an empty or missing array is not passed to the editor.
                        If Not arr_ResultOids Is Nothing Then
                            If arr_ResultOids.Length > 0 Then
                                AcadDoc.Editor.SetImpliedSelection(arr_ResultOids)
                            End If
                        End If

                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            ' The count comes from the final array, so with the visibility option
                            ' it can be 0 while the function still returns True.
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Elemente selektiert: " & arr_ResultOids.GetLength(0).ToString, True, False, True)
                        Else
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Objects selected: " & arr_ResultOids.GetLength(0).ToString, True, False, True)
                        End If
                        bRet = True
                    Else
                        'Selection Set löschen:
                        If pSSGetClearBefore Then
                            ' With SSGetClearBefore set, a run that finds nothing empties the
                            ' selection through the helper; otherwise the previous selection is
                            ' left as it is.
                            SelectionSetHelper.CBoxSelection_CLEAR()
                        End If

                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Keine Elemente lt. Filter gefunden", True, False, True)
                        Else
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("No objects found (matching this filter)", True, False, True)
                        End If
                        bRet = False
                    End If
                Catch ex As Exception
                    ' Errors from building the filter or from selecting are reported with the
                    ' exception attached.
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Selektion von Objekten.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating selection set.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If
                    bRet = False
                Finally

                End Try
            End If

        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The message names the module by its registered app name and the executing
                ' assembly's name.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            End If
            bRet = False
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Parses "(code . value)" pairs into a ResultBuffer: a quoted value is stored as a string, an
    ''' unquoted number as a number, as entget gives them.
    ''' Example: (0 . "*LINE*")(8 . "0,1,2")(62 . 1) gives (0, "*LINE*"), (8, "0,1,2") and (62, 1).
    ''' </summary>
    Private Function getSSgetFilter() As Autodesk.AutoCAD.DatabaseServices.ResultBuffer
        Dim resBuf As New Autodesk.AutoCAD.DatabaseServices.ResultBuffer
        ' The string is consumed from the front with Mid, and each pass of the outer loop removes
        ' one "(code . value)" pair.
        Dim str As String = pSSGetFilterStr.Trim
        While str.Length > 0
            Dim quote As Boolean = False

            ' Text before the next "(" is skipped, so spaces or stray characters between pairs are
            ' ignored.
            While Not str.StartsWith("(") AndAlso str.Length > 0
                str = Mid(str, 2)
            End While
            If str.Length > 0 Then
                str = Mid(str, 2)
                'alles lesen bis zur ersten schliessenden Klammer:
                Dim s As String = ""
                ' A double quote toggles quote mode, so a ")" inside a quoted value does not end
                ' the pair; if no closing parenthesis follows, the rest of the string becomes this
                ' pair's content.
                While (quote OrElse Not str.StartsWith(")")) AndAlso str.Length > 0
                    Dim c As String = Left(str, 1)
                    If c = """" Then
                        quote = Not quote
                    End If
                    s &= c
                    str = Mid(str, 2)
                End While
                'Jetzt können wir das trennen:
                Dim resbuf_code As String
                ' Example: for s = 8 . "0,1,2" the code is "8", and the value after trimming is .
                ' "0,1,2".
                resbuf_code = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(s, 0, " ")
                Dim resbuf_value As String = Mid(s, resbuf_code.Length + 1).Trim
                ' Leading dots are dropped one at a time, with trimming after each, so the example
                ' above leaves "0,1,2" still in its quotes.
                While resbuf_value.StartsWith(".") 'Separators like "( 2 . VALUE )"
                    resbuf_value = Mid(resbuf_value, 2).Trim
                End While
                ' Surrounding quotes are removed only when the value both starts and ends with
                ' one; otherwise an integer or a real is stored as that number (colour, flags,
                ' ...), anything else as written.
                If resbuf_value.StartsWith("""") AndAlso resbuf_value.EndsWith("""") Then
                    resbuf_value = Mid(resbuf_value, 2, resbuf_value.Length - 2)
                    ' Convert.ToInt32 throws for a code that is not a number, and the caller
                    ' reports that as a syntax error.
                    resBuf.Add(New Autodesk.AutoCAD.DatabaseServices.TypedValue(Convert.ToInt32(resbuf_code), resbuf_value))
                Else
                    Dim resbuf_int As Integer, resbuf_real As Double
                    ' Example: (62 . 1) stores the integer 1, while (40 . 2.5) fails the integer
                    ' test and stores the real 2.5; the real is read with the invariant culture,
                    ' so its decimal separator is a dot.
                    If Integer.TryParse(resbuf_value, resbuf_int) Then
                        resBuf.Add(New Autodesk.AutoCAD.DatabaseServices.TypedValue(Convert.ToInt32(resbuf_code), resbuf_int))
                    ElseIf Double.TryParse(resbuf_value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, resbuf_real) Then
                        resBuf.Add(New Autodesk.AutoCAD.DatabaseServices.TypedValue(Convert.ToInt32(resbuf_code), resbuf_real))
                    Else
                        ' An unquoted word such as LINE is also stored as a string.
                        resBuf.Add(New Autodesk.AutoCAD.DatabaseServices.TypedValue(Convert.ToInt32(resbuf_code), resbuf_value))
                    End If
                End If
                ' Closing parentheses after the pair are skipped, so the next pass starts at the
                ' following pair or at stray text.
                str = str.Trim
                While str.StartsWith(")")
                    str = Mid(str, 2)
                End While
            End If
        End While

        If str.Trim.Length > 0 Then Throw New Exception("Syntax error in LISP-FilterString")
        Return resBuf
    End Function

    ''' <summary>
    ''' Holds the raw filter text as entered; it is empty by default, and executeFunction refuses an
    ''' empty filter.
    ''' </summary>
    Private pSSGetFilterStr As String = ""
    <Browsable(True),
     DisplayName("LISP Filter"),
     Description("LISP Filterstring according to ssget function. " &
                 "like: (0 . ""*LINE*"")(8 . ""0"") to select all objects like ""*LINE*"" " &
                 "on layer ""0"", these are the same pairs in parantheses as command (entget (car (entsel))) returns from an object." & vbCrLf &
                 "LISP Filterstring wie SSGET-Funktion in LISP, z.B. (0 . ""*LINE*"")(8 . ""0"") um alle Objekte vom Typ *LINE* " &
                 "auf Layer 0 zu selektieren. Dieses sind die gleichen Wertepaare in Klammern, die der Lispbefehl (entget (car (entsel))) " &
                 "von einem Objekt retourniert."),
     Category("Function-Details")>
    Public Property SSGetFilterStr() As String
        'https://help.autodesk.com/view/OARX/2019/ENU/?guid=GUID-435F8DDA-F18F-491B-8EC7-F528D2C8BE43
        Get
            Return pSSGetFilterStr
        End Get
        Set(value As String)
            pSSGetFilterStr = value
        End Set
    End Property

    ''' <summary>
    ''' True by default, so each run replaces the previous selection unless the setting is switched
    ''' off.
    ''' </summary>
    Private pSSGetClearBefore As Boolean = True
    <Browsable(True),
    DisplayName("Clear previous selection"),
    Description("TRUE ..." &
                " Start new selection, FALSE ... add new selection to previous selectionset." & vbCrLf &
                "TRUE ... neue Selektion starten, FALSE ... neue Objekte zu bestehender Selektion hinzufügen."),
    Category("Function-Details")>
    Public Property SSGetClearBefore() As Boolean
        Get
            Return pSSGetClearBefore
        End Get
        Set(value As Boolean)
            pSSGetClearBefore = value
        End Set
    End Property

    ''' <summary>
    ''' False by default, matching the DefaultValue attribute, so the grid marks the setting as
    ''' changed only when it is switched on.
    ''' </summary>
    Private pSSGetVisibleObjectsOnly As Boolean = False
    <Browsable(True),
    DefaultValue(False),
    DisplayName("Select objects only in current space/on thawed layers"),
    Description("TRUE ..." &
                " only objects can be selected, which are in the current space (e.g. model-space) and which are " &
                "on thawed layers, FALSE ... objects in other spaces and also on frozen layers are selected." &
                vbCrLf &
                "TRUE ... Selektion nur von Objekten im aktuellen Bereich (z.B. Modellbereich) " &
                "und auf getauten Layern, FALSE ... Objekte aus anderen Bereichen und auf geforenen Layern " &
                "können selektiert werden"),
    Category("Function-Details")>
    Public Property SSGetVisibleObjectsOnly() As Boolean
        Get
            Return pSSGetVisibleObjectsOnly
        End Get
        Set(value As Boolean)
            pSSGetVisibleObjectsOnly = value
        End Set
    End Property

End Class

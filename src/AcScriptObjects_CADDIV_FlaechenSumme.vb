' Sums room areas into collector blocks of an AutoCAD drawing. executeFunction selects room blocks
' and collector blocks by their configured layers, erases the arrows from earlier runs, and for
' each collector gathers the rooms whose RAUM_ID matches the collector's ID_Filter pattern. Each
' collector attribute tagged FILTER_… holds semicolon-separated patterns, which CheckFilter tests
' against each gathered room's RAUM_WIDMUNG_CODE. The RAUM_FLAECHE values of matching rooms are
' scaled, summed and written into the paired FLAECHE_… attribute, and DrawArrow links each counted
' room to its collector. All edits share one transaction under a document lock and are committed
' only if the whole pass succeeds.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Drawing
Imports System.Drawing.Design

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.mmath

Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxConstants



''' <summary>
''' Serializable so its settings can be stored; the two icon properties are marked XmlIgnore and
''' stay out of XML serialization.
''' </summary>
<Serializable()> Public Class AcScriptObjects_CADDIV_FlaechenSumme
    Inherits CBoxBase

    ''' <summary>
    ''' Backing fields for the icon overrides; they hold Nothing until an image is assigned through
    ''' the properties.
    ''' </summary>
    Private pUserDef_FunctionTreeIconImageSmall As Image = Nothing
    Private pUserDef_FunctionTreeIconImageLarge As Image = Nothing

    Public Sub New()
        If IsNothing(pUserDef_FunctionTreeIconImageSmall) Then
            Try
                pUserDef_FunctionTreeIconImageSmall = Nothing
            Catch ex As System.Exception

            End Try
        End If
        If IsNothing(pUserDef_FunctionTreeIconImageLarge) Then
            Try
                pUserDef_FunctionTreeIconImageLarge = Nothing
            Catch ex As System.Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' The setter keeps the image in the local field and also hands it to the base class, so both
    ''' hold the same image. The two leading tab characters in the display name place it ahead of
    ''' names that start with printable characters when the grid sorts alphabetically.
    ''' </summary>
    <Browsable(True), XmlIgnore, DisplayName(vbTab & vbTab & "Function Tree-IconImage small"),
        Description("Icon for function/node in tree"), Category("Global"),
        Editor(GetType(ImageEditor), GetType(UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageSmall As Image
        Get
            Return pUserDef_FunctionTreeIconImageSmall
        End Get
        Set(value As Image)
            Dim empty As Image = Me.pUserDef_FunctionTreeIconImageSmall
            Me.pUserDef_FunctionTreeIconImageSmall = value
            MyBase.UserDef_FunctionTreeIconImageSmall = value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as the small icon: a local field plus forwarding to the base class.
    ''' </summary>
    <Browsable(True), XmlIgnore, DisplayName(vbTab & vbTab & "Function Tree-IconImage small"),
        Description("Icon for function/node in tree (preview in popup)"), Category("Global"),
        Editor(GetType(ImageEditor), GetType(UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageLarge As Image
        Get
            Return pUserDef_FunctionTreeIconImageLarge
        End Get
        Set(value As Image)
            Dim empty As Image = Me.pUserDef_FunctionTreeIconImageLarge
            Me.pUserDef_FunctionTreeIconImageLarge = value
            MyBase.UserDef_FunctionTreeIconImageLarge = value
        End Set
    End Property

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Any language code beginning with DE, in any letter case, gets the German text; every
            ' other code falls back to English. The same test chooses the message language
            ' throughout the class.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Flächen über Filter gruppieren und Attributswerte daraus befüllen"
            Else
                Return "Group areas by filter and fill values into blockattributes"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' Prefixes the group name and a line break to the same text used as the item name.
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Flächen über Filter gruppieren und Attributswerte daraus befüllen"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Group areas by filter and fill values into blockattributes"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group name comes from a lookup indexed by the numeric language code.
            Return CBoxGroupName_CAFMDIV(LanguageCodeAsInt)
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
                Return "Flächen über Filter gruppieren und Attributswerte daraus befüllen"
            Else
                Return "Group areas by filter and fill values into blockattributes"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim temp As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            temp = "Flächen über Filter gruppieren und Attributswerte daraus befüllen"
            temp = temp & vbCrLf
            ' Each language variant is two lines, each ending in CRLF; the second line embeds a
            ' support contact constant.
            temp = temp & "Für die Konfiguration, damit Filter und Zielblöcke mit passenden Attributen vollständig definiert sind, empfehlen wir, mit uns Kontakt aufzunehmen (" & CBoxConstants.TORTERIOHotlineEMail & ")"
            temp = temp & vbCrLf
        Else
            temp = "Group areas by filter and fill values into blockattributes."
            temp = temp & vbCrLf
            temp = temp & "For your individual configuration (which is a bit tricky), we would suggest that you get in contact with us to make sure all parts of the definitions like blocks, attributes, filter properties are working well for you (" & CBoxConstants.TORTERIOHotlineEMail & ")"
            temp = temp & vbCrLf
        End If
        Return temp
    End Function

    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim Result As Boolean = False
        Try

            ' No setup is done here, so loading reports success whenever this point is reached.
            Result = True
        Catch ex As System.Exception

        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Read-only registration name, also shown in the not-activated message.
    ''' </summary>
    Private _TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppName As String
        Get
            Return Me._TORTERIORegAppName
        End Get
    End Property

    Private _TORTERIORegAppID As String = "5930"
    Public Overrides ReadOnly Property TORTERIORegAppID As String
        Get
            Return Me._TORTERIORegAppID
        End Get
    End Property

    ''' <summary>
    ''' Returns True only after the transaction commits; returns False on any exception or when the
    ''' module is not activated.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean

        Dim success As Boolean = True
        Dim myTrans As Transaction = Nothing
        Dim doclock As DocumentLock = Nothing

        Dim Ass As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        ' Activation is checked against the executing assembly; when it fails, only a message is
        ' written and the drawing is not touched.
        If Me.IsActivated(Ass) Then
            ' An empty room-layer setting is replaced by the wildcard * before selection; the
            ' collector layer gets no such default.
            If String.IsNullOrEmpty(pLayerNameRoomBlock) Then pLayerNameRoomBlock = "*"
            Try
                ' The lock and the transaction are both released in Finally. Disposing a
                ' transaction without committing it discards every change made in it.
                doclock = AcadDoc.LockDocument
                myTrans = AcadDoc.Database.TransactionManager.StartTransaction

                Dim SsetRoom As SelectionSet = getSelectionSet(AcadDoc.Editor, Me.pLayerNameRoomBlock, True, False, "")
                Dim SsetArea As SelectionSet = getSelectionSet(AcadDoc.Editor, Me.pLayerNameAreaBlock, True, False, "")
                ' Both collections open their entities for write in this transaction, so collector
                ' attributes can be written without reopening them.
                Dim RoomObjColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(SsetRoom, myTrans, OpenMode.ForWrite)
                Dim AreaObjColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(SsetArea, myTrans, OpenMode.ForWrite)

                ' Old arrows are erased before any new ones are drawn, so after a successful run
                ' the arrow layer holds only this pass's arrows. Because the erase shares the
                ' transaction, a failure later in the run restores them.
                Me.DeleteArrows(AcadDoc, myTrans)


                ' Summing runs only if at least one room block was selected; otherwise the arrow
                ' deletion is still committed.
                If Not IsNothing(SsetRoom) AndAlso SsetRoom.GetObjectIds.Length > 0 Then
                    If Not IsNothing(SsetRoom) AndAlso SsetRoom.GetObjectIds.Length > 0 Then
                        For Each ent As Entity In AreaObjColl
                            If TypeOf ent Is BlockReference Then
                                Dim bl As BlockReference = ent
                                Dim attcoll As DatabaseServices.AttributeCollection = bl.AttributeCollection
                                ' ID_Filter is a VB Like pattern compared after upper-casing both
                                ' sides. For example, "a1*" collects rooms whose RAUM_ID is
                                ' "A1.05" or "a1-2".
                                Dim FilterVal As String = BlockRefGetAttValue(myTrans, attcoll, "ID_Filter")
                                Dim Refcoll As New List(Of BlockReference)

                                ' Refcoll is built once per collector and reused by every FILTER_
                                ' attribute of that collector.
                                For Each eRoom As Entity In RoomObjColl
                                    If TypeOf eRoom Is BlockReference Then
                                        Dim RoomBl As BlockReference = eRoom
                                        attcoll = RoomBl.AttributeCollection
                                        Dim RoomWidmung As String = BlockRefGetAttValue(myTrans, attcoll, "RAUM_ID")
                                        If RoomWidmung.ToUpper Like FilterVal.ToUpper Then
                                            Refcoll.Add(RoomBl)
                                        End If
                                    End If
                                Next

                                ' Every attribute is visited, but only tags beginning with FILTER_
                                ' (in any case) drive a sum.
                                For Each attid As ObjectId In bl.AttributeCollection
                                    Dim att As AttributeReference = myTrans.GetObject(attid, OpenMode.ForRead)
                                    If att.Tag.ToUpper.StartsWith("FILTER_") Then
                                        ' The sum restarts for each filter attribute, so a filter
                                        ' that matches no room still writes 0 in the configured
                                        ' format.
                                        Dim Flaecheval As Double = 0
                                        For Each AreaBl As BlockReference In Refcoll
                                            attcoll = AreaBl.AttributeCollection
                                            Dim widmungCode As String = BlockRefGetAttValue(myTrans, attcoll, "RAUM_WIDMUNG_CODE")
                                            If CheckFilter(att.TextString, widmungCode) Then
                                                attcoll = AreaBl.AttributeCollection
                                                ' Commas become dots because Val reads only the dot
                                                ' as a decimal point. Val also stops at the first
                                                ' character it cannot use. For example, "12,5 m2"
                                                ' becomes "12.5 m2" and then 12.5, which an
                                                ' AreaFactor of 1 leaves at 12.5. Text without a
                                                ' leading number counts as 0.
                                                Flaecheval += Val(BlockRefGetAttValue(myTrans, attcoll, "RAUM_FLAECHE").Replace(",", ".")) * Me.pAreaFactor
                                                ' One arrow is drawn for each counted room and each
                                                ' filter attribute, so a room counted by two FILTER_
                                                ' attributes gets two overlapping arrows.
                                                DrawArrow(AcadDoc, myTrans, Me.pArrowLayername, AreaBl.Position, bl.Position)
                                            End If
                                        Next
                                        attcoll = bl.AttributeCollection
                                        ' The target tag is derived from the upper-cased filter
                                        ' tag, e.g. "Filter_Buero" becomes "FLAECHE_BUERO".
                                        ' DecNumbers 2 builds the format "0.00", so 12.5 is
                                        ' written as "12.50" followed by a space and the suffix.
                                        ' The decimal separator follows the current culture.
                                        ' DecNumbers outside 0 to 8 makes Substring throw, and the
                                        ' catch below then abandons the whole run.
                                        BlockRefSetAttValue(myTrans, attcoll, att.Tag.ToUpper.Replace("FILTER_", "FLAECHE_"), Flaecheval.ToString("0." & "00000000".Substring(0, pDecNumbers)) & " " & pAreaSuffix, False, False)
                                    End If
                                Next
                            End If
                        Next

                    End If
                End If

                ' Reached only when every collector was processed without an exception.
                myTrans.Commit()
                success = True
            Catch ex As System.Exception
                ' Any exception ends the run with False. Because Commit was skipped, disposing the
                ' transaction discards all edits, including the arrow deletion.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Fehler beim Schließen von Polyline(n)", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Error closing polyline(s)", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                success = False
            Finally
                ' The transaction is disposed before the document lock is released.
                If Not IsNothing(myTrans) Then myTrans.Dispose()
                If Not IsNothing(doclock) Then doclock.Dispose()
            End Try

        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            success = False
        End If
        Return success
    End Function

    ''' <summary>
    ''' Erases every entity the selection returns for the arrow layer, not only polylines made by
    ''' DrawArrow. An empty arrow layer skips deletion, just as DrawArrow then draws nothing.
    ''' </summary>
    Private Sub DeleteArrows(acaddoc As Document, ta As Transaction)
        If Me.pArrowLayername <> String.Empty Then
            Dim aSSet As SelectionSet = getSelectionSet(acaddoc.Editor, Me.pArrowLayername, True, False, "")
            Dim aColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(aSSet, ta, OpenMode.ForWrite)
            If Not aColl Is Nothing AndAlso aColl.Count > 0 Then
                For Each ent As Entity In aColl
                    ent.Erase()
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a flat three-vertex polyline in model space from the room to the collector, dropping
    ''' Z. The first segment is a shaft of constant width ArrowWidth. The second segment starts at
    ''' three times that width and narrows to 0 at the target, forming the head. For example, from
    ''' (0,0) to (8,0) with width 0.1, the shaft runs to (7,0) at width 0.1 and the head is 0.3 wide
    ''' at its base.
    ''' </summary>
    Private Sub DrawArrow(acaddoc As Document, ta As Transaction, Layername As String, Pnt_From As Point3d, Pnt_to As Point3d)
        If Layername <> String.Empty Then
            Dim apnt2d_from As New Point2d(Pnt_From.X, Pnt_From.Y)
            Dim apnt2d_to As New Point2d(Pnt_to.X, Pnt_to.Y)
            Dim acblt As BlockTableRecord = getModelSpace(ta, acaddoc.Database, OpenMode.ForWrite)
            ' The head's base sits 87.5 % of the way from the room to the collector.
            Dim apnt2d_big As New Point2d(apnt2d_from.X + (apnt2d_to.X - apnt2d_from.X) * 0.875,
                                          apnt2d_from.Y + (apnt2d_to.Y - apnt2d_from.Y) * 0.875)
            Dim Arrowlen As Double = GetDist2d(apnt2d_from, apnt2d_to)

            Dim acpoly1 As New Polyline
            acpoly1.AddVertexAt(0, apnt2d_from, 0.0, Me.pArrowWidth, Me.pArrowWidth)
            acpoly1.AddVertexAt(1, apnt2d_big, 0.0, 3 * Me.pArrowWidth, 0.0)
            acpoly1.AddVertexAt(2, apnt2d_to, 0.0, 0.0, 0.0)

            ' The layer ID is fetched through createLayer for every arrow and assigned before the
            ' entity is appended.
            Dim lid As ObjectId = CBoxToolsCAD.createLayer(ta, acaddoc.Database, Layername, False)
            acpoly1.LayerId = lid

            ' Appending and then registering with the transaction ties the new polyline to the
            ' transaction's commit or abort.
            acblt.AppendEntity(acpoly1)
            ta.AddNewlyCreatedDBObject(acpoly1, True)

        End If
    End Sub

    ''' <summary>
    ''' Returns True when val matches any semicolon-separated Like pattern in Filterstr. For
    ''' example, "B*;WC" matches "BUERO" and "wc" but not "FLUR"; an empty filter string matches
    ''' nothing.
    ''' </summary>
    Private Function CheckFilter(Filterstr As String, val As String) As Boolean
        If Filterstr <> String.Empty Then
            Dim arr() As String = Filterstr.Split(";".ToCharArray)
            For Each fil As String In arr
                ' Both sides are upper-cased, so letters in a pattern match in either case.
                ' An empty entry, as from ";;", matches only an empty code. When no pattern
                ' matches, the function ends without Return and yields False.
                If val.ToUpper Like fil.ToUpper Then
                    Return True
                End If
            Next
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The numeric prefixes in the display names keep these settings in order under the grid's
    ''' alphabetical sort. This layer name selects the room blocks.
    ''' </summary>
    <Browsable(True), DisplayName("01_Layername_Raumblock"), Description("Layername of block in room" & vbCrLf & "Layername von des Raumblocks"), Category("Function-Details")>
    Public Property LayerNameRoomBlock As String
        Get
            Return pLayerNameRoomBlock
        End Get
        Set(value As String)
            pLayerNameRoomBlock = value
        End Set
    End Property
    Private pLayerNameRoomBlock As String = ""

    ''' <summary>
    ''' Layer of the collector blocks; it is passed to the selection unchanged, even when empty.
    ''' </summary>
    <Browsable(True), DisplayName("02_Layername_Sammelbock"), Description("Layername of block to be filled" & vbCrLf & "Layername von des Blocks der befüllt werden soll"), Category("Function-Details")>
    Public Property LayerNameAreaBlock As String
        Get
            Return pLayerNameAreaBlock
        End Get
        Set(value As String)
            pLayerNameAreaBlock = value
        End Set
    End Property
    Private pLayerNameAreaBlock As String = ""

    ''' <summary>
    ''' Written after one space behind every summed value.
    ''' </summary>
    <Browsable(True), DisplayName("03_Flächensuffix"), Description("Suffix hinter dem Flächenwert" & vbCrLf), Category("Function-Details")>
    Public Property AreaSuffix As String
        Get
            Return pAreaSuffix
        End Get
        Set(value As String)
            pAreaSuffix = value
        End Set
    End Property
    Private pAreaSuffix As String = ""

    ''' <summary>
    ''' Used as the number of zeros taken from "00000000", so only 0 to 8 can be formatted.
    ''' </summary>
    <Browsable(True), DisplayName("04_Dezimalstellen"), Description("Number of digits" & vbCrLf & "Anzahl der Dezimalstellen"), Category("Function-Details")>
    Public Property DecNumbers As Integer
        Get
            Return pDecNumbers
        End Get
        Set(value As Integer)
            pDecNumbers = value
        End Set
    End Property
    Private pDecNumbers As Integer = 2

    ''' <summary>
    ''' The arrow layer; an empty value switches off both the deletion of old arrows and the drawing
    ''' of new ones.
    ''' </summary>
    <Browsable(True), DisplayName("05_Pfeil-Layername"), Description("Layername to draw arrows on (if this field is empty, not arrows will be created)" & vbCrLf & "Layer auf den die Pfeile gelegt werden" & _
                                                                         "(Wenn leer, dann wird kein Pfeil gezeichnet)"), Category("Function-Details")>
    Public Property ArrowLayernam As String
        Get
            Return pArrowLayername
        End Get
        Set(value As String)
            pArrowLayername = value
        End Set
    End Property
    Private pArrowLayername As String = ""

    ''' <summary>
    ''' Width of the arrow shaft; the head's base is three times this value.
    ''' </summary>
    <Browsable(True), DisplayName("06_Pfeil-Stärke"), Description("Width for the Arrow" & vbCrLf & "Stärke des Pfeils"), Category("Function-Details")>
    Public Property ArrowWidth As Double
        Get
            Return pArrowWidth
        End Get
        Set(value As Double)
            pArrowWidth = value
        End Set
    End Property
    Private pArrowWidth As Double = 0.1

    ''' <summary>
    ''' Multiplies each room's area before it is added, e.g. a factor of 0.5 turns 12.5 into 6.25.
    ''' </summary>
    <Browsable(True), DisplayName("07_Werteskalierung"), Description("Factor for other units then m " & vbCrLf & "Faktor für andere Einheiten"), Category("Function-Details")>
    Public Property AreaFactor As Double
        Get
            Return pAreaFactor
        End Get
        Set(value As Double)
            pAreaFactor = value
        End Set
    End Property
    Private pAreaFactor As Double = 1
End Class

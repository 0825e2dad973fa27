' For each outer boundary curve that has islands inside it, builds one continuous closed polyline
' that runs along the outline and detours into those islands, and adds it to model space.
' executeFunction opens a transaction and a document lock and calls GenIslandByLayers. That method
' gathers curves from the configured outer and inner layers, or group by group when UseGroups is
' set, and wraps them as TORTERIOCurve point lists. GenIslands then takes the outers largest first
' and merges each outer's top-level islands in nearest-first order through mmath.CombinePolys. The
' original outer is erased, and so is any joined island whose area is below MaxSize_DeleteIsland.
' Everything runs in one transaction, which is committed only when no exception escapes.
Option Explicit On
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Contexts
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOCurveSegmented

<Serializable()>
Public Class AcScriptObjects_IslandGenerate
    Inherits CBoxBase
    ''' <summary>
    ''' The caption is German when the language code starts with "DE" and English otherwise; the
    ''' other captions and the help text choose their language the same way.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Inseln mit Außenpolygon verbinden."
            Else
                Return "Join islands with outlines/polygons."
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf & "Erstellt eine neues Außenpolygon, welches verbunden mit den Inseln ist (Wie Inseln lt. RKV verwendet werden)."
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Generates a new outline based on the existing one with joined islands (for islands as used in RKV)."
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CAFMDIV(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Inseln mit Außenpolygon verbinden."
            Else
                Return "Join islands with outlines/polygons."
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' The help text is built from several lines joined with CRLF.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim RetVal As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            RetVal = "Diese Funktion verbindet Außenpolylinien mit Inseln, Ergebniselemente werden in Magenta auf dem Außenkantenlayer erstellt (damit diese gefiltert werden können)."
            RetVal &= vbCrLf & "Die neue Ergebnispolylinie ist ein durchgehender Linienzug, der Außenkante und Innenkanten verbunden hat."
            RetVal &= vbCrLf & "Parameter 'Max delete area': Innenflächen (Originalobjekte) kleiner als diese Angabe werden entfernt (bei der Berechnung der Abzugsflächen für die neue Polylinie werden diese dennoch berücksichtigt)."
        Else
            RetVal = "This function joins outlines (polylines) with their islands, resulting polylines are created on the outline-layer with color magenta (to have the option to filter them)."
            RetVal &= vbCrLf & "The resulting polyline is a new polygon which is based on the outline with connections to the island(s)"
            RetVal &= vbCrLf & "Parameter 'Max delete area': Inner borders (original objects) smaller than this will be deleted (the new outline of course will include these deduction areas)."
        End If
        Return RetVal
    End Function
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim retVal As Boolean = False
        Try
            retVal = True
        Catch ex As System.Exception

        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' The transaction is started before the document is locked. Finally disposes the transaction
    ''' first, which rolls back any transaction that was not committed, and then releases the lock.
    ''' Any exception is reported and turns the result into False.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim RetVal As Boolean = True
        Dim ta As Transaction = Nothing
        Dim editDoc As DocumentLock = Nothing
        Try
            Try
                ' Errors inside GenIslandByLayers are reported there and rethrown, so nothing of
                ' a failed run is committed.
                ta = AcadDoc.Database.TransactionManager.StartTransaction
                editDoc = AcadDoc.LockDocument
                GenIslandByLayers(AcadDoc, ta, pOuterLayer, pInnerLayer)
                ta.Commit()
                RetVal = True
            Catch ex As System.Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Inseln mit Außenpolygonen verbinden.", ex, MsgTypes.Exception, False, Nothing)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error joining polygons with islands.", ex, MsgTypes.Exception, False, Nothing)
                End If
                RetVal = False
            End Try
        Finally
            If ta IsNot Nothing Then ta.Dispose()
            If editDoc IsNot Nothing Then editDoc.Dispose()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Has two modes. Layer mode works on whole-drawing selections. Group mode works inside each
    ''' drawing group separately, so islands are only joined to outers in the same group.
    ''' </summary>
    Private Sub GenIslandByLayers(ByVal acaddoc As Document, ByVal ta As Transaction, ByVal outerlayer As String, ByVal innerlayer As String)
        Try
            Dim Outers As DBObjectCollection
            Dim Inners As DBObjectCollection

            Dim polyset As SelectionSet
            Dim boundset As SelectionSet


            Dim edit As Editor = acaddoc.Editor
            ' Both sets are opened for write because GenIslands may erase the original curves.
            polyset = getSelectionSet(edit, outerlayer, True, False, "")
            edit = acaddoc.Editor

            ' A blank inner layer takes the curves of every layer.
            boundset = getSelectionSet(edit, If(innerlayer = "", "*", innerlayer), True, False, "")

            Outers = SelectionSet_to_DBObjectCollection(polyset, ta, OpenMode.ForWrite)
            Inners = SelectionSet_to_DBObjectCollection(boundset, ta, OpenMode.ForWrite)


            Dim Islands As New DBObjectCollection
            Dim OuterCurves As New List(Of TORTERIOCurve)
            Dim InnerCurves As New List(Of TORTERIOCurve)

            Dim currPs As Polyline

            Dim B As DBObject
            Dim db As Database = acaddoc.Database
            Dim MS As BlockTableRecord = getModelSpace(ta, db, OpenMode.ForWrite)

            ' In layer mode the two selections are independent, so a curve on a layer that matches
            ' both lists appears twice, as separate wrappers that share one ObjectId. GenIslands
            ' drops such duplicates by comparing ObjectIds.
            If (pUseGroups = False) Then
                OuterCurves = FilterCurves(Outers)
                InnerCurves = FilterCurves(Inners)


                ' If no outer curves were found, FilterCurves gives Nothing, the loop in
                ' GenIslands never runs, and the returned collection is empty.
                Islands = GenIslands(OuterCurves, InnerCurves)

                For Each B In Islands
                    ' Every item GenIslands returns is a new Polyline. Setting Closed links the
                    ' last vertex back to the first one.
                    currPs = B
                    currPs.Closed = True
                    MS.AppendEntity(currPs)
                    ta.AddNewlyCreatedDBObject(currPs, True)
                Next

            Else
                ' Each group is handled on its own: fresh curve lists are built from its members,
                ' and every resulting polyline is appended to that same group.
                Dim groupDict As DBDictionary = ta.GetObject(acaddoc.Database.GroupDictionaryId, OpenMode.ForWrite)
                If (groupDict Is Nothing = False AndAlso groupDict.Count > 0) Then
                    For Each entry As DBDictionaryEntry In groupDict
                        Dim gr As Group = ta.GetObject(entry.Value, OpenMode.ForWrite)

                        Dim newpoly As Polyline = Nothing
                        OuterCurves = New List(Of TORTERIOCurve)
                        InnerCurves = New List(Of TORTERIOCurve)

                        For Each curId As ObjectId In gr.GetAllEntityIds
                            ' The fourth argument forces members on locked layers to open for
                            ' write as well, so their originals can still be erased.
                            Dim ent As Entity = ta.GetObject(curId, OpenMode.ForWrite, False, True)
                            If (TypeOf ent Is Curve) Then
                                Dim newC As New TORTERIOCurve(ent, pSegmentTolerance)
                                ' Layer names compare case-insensitively; a curve on a layer named
                                ' for both lists lands in both. A blank inner layer takes every curve.
                                If ent.Layer.ToLower = outerlayer.ToLower Then OuterCurves.Add(newC)
                                If innerlayer = "" OrElse ent.Layer.ToLower = innerlayer.ToLower Then InnerCurves.Add(newC)
                            End If
                        Next

                        Islands = GenIslands(OuterCurves, InnerCurves)
                        For Each crv As Curve In Islands
                            currPs = crv
                            currPs.Closed = True
                            MS.AppendEntity(currPs)
                            ' The ObjectId is read after AppendEntity has given the new polyline
                            ' one, so the group receives a valid id.
                            Dim objID As ObjectId = currPs.Id
                            ta.AddNewlyCreatedDBObject(currPs, True)
                            gr.Append(objID)

                        Next
                    Next

                End If

            End If

        Catch ex As System.Exception
            ' The error is logged here and then rethrown, so executeFunction skips Commit and
            ' reports the failure as well.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Insel verbinden", "genIslandByLayers", ex, MsgTypes.Exception, False, Nothing)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Repeatedly takes the largest remaining outer and merges its top-level islands into its point
    ''' list one at a time, always taking the nearest island next. It returns the new polylines and
    ''' removes processed curves from both work lists. Outers that contain no island produce no
    ''' result and are not erased.
    ''' </summary>
    Private Function GenIslands(ByVal outerents As List(Of TORTERIOCurve), ByVal innerents As List(Of TORTERIOCurve)) As DBObjectCollection

        Dim tlist As New List(Of TORTERIOCurve)
        Dim retents As New DBObjectCollection
        ' SortBySize gives Nothing for an empty or missing list, which ends the While loop
        ' immediately.
        outerents = SortBySize(outerents)
        ' FilterCurves gives Nothing when the inner layer holds no curves.
        If innerents Is Nothing Then innerents = New List(Of TORTERIOCurve)

        Dim currOuter As TORTERIOCurve

        While outerents Is Nothing = False AndAlso outerents.Count > 0
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                AcSendMessage("Flächen noch zu verarbeiten: " & outerents.Count.ToString, True, False, True)
            Else
                AcSendMessage("Polygons remaining: " & outerents.Count.ToString, True, False, True)
            End If
            Debug.Print(outerents.Count.ToString)
            outerents = SortBySize(outerents)

            currOuter = outerents(0)

            Dim newIntern As New List(Of TORTERIOCurve)
            For Each currInn As TORTERIOCurve In innerents
                ' Collects the inner curves that IsCompInArea places inside the current outer. A
                ' curve whose area cmpArea matches one already collected is skipped, so coincident
                ' copies are joined only once.
                If mmath.IsCompInArea(currOuter.pnts, currInn.pnts) Then
                    Dim isDuplicate As Boolean = False
                    For Each currEx As TORTERIOCurve In newIntern
                        If mmath.cmpArea(currEx.pnts, currInn.pnts) Then isDuplicate = True
                    Next
                    If isDuplicate = False Then
                        newIntern.Add(currInn)
                    End If

                End If
            Next

            Dim newInTemp As New List(Of TORTERIOCurve)
            If newIntern.Count > 0 Then

                ' Keeps only islands that do not lie inside another collected island. For example,
                ' if outer A holds island B and B holds C, only B is joined here, and C stays in
                ' innerents.
                For Each A As TORTERIOCurve In newIntern
                    Dim isInsideOther As Boolean = False
                    For Each B As TORTERIOCurve In newIntern
                        If (B.oricurve.ObjectId <> A.oricurve.ObjectId) Then
                            If mmath.IsCompInArea(B.pnts, A.pnts) = True Then
                                isInsideOther = True
                            End If
                        End If
                    Next

                    If isInsideOther = False Then
                        newInTemp.Add(A)
                    End If
                Next
                ' Starts as the outer's own points and grows each time an island is combined into
                ' it.
                Dim joinedOuter As Point3dCollection = currOuter.pnts

                tlist = New List(Of TORTERIOCurve)
                While newInTemp.Count > 0
                    ' The islands are re-sorted on every pass because distances are measured
                    ' against the outline as it has grown so far.
                    newInTemp = SortbyShortestDist(joinedOuter, newInTemp)
                    Dim currTodo As TORTERIOCurve = newInTemp.Item(0)

                    joinedOuter = mmath.CombinePolys(joinedOuter, currTodo.pnts)

                    tlist = New List(Of TORTERIOCurve)
                    ' Removing the joined island from outerents keeps a curve that lies on both
                    ' layers from later being processed as an outer itself. Removing it from
                    ' innerents keeps it from being joined into a second outer.
                    For Each Outer As TORTERIOCurve In outerents
                        If Outer.oricurve.ObjectId <> currTodo.oricurve.ObjectId Then
                            tlist.Add(Outer)
                        End If

                    Next
                    outerents = tlist

                    tlist = New List(Of TORTERIOCurve)
                    For Each Inner As TORTERIOCurve In innerents
                        If Inner.oricurve.ObjectId <> currTodo.oricurve.ObjectId Then
                            tlist.Add(Inner)
                        End If
                    Next
                    innerents = tlist

                    ' Only the original is erased; the island is already part of joinedOuter. With
                    ' the default of 1.0, an island of area 0.5 is erased and one of area 2.0
                    ' stays in the drawing.
                    If currTodo.Area < pMaxSizeDelete Then
                        currTodo.oricurve.Erase()
                    End If
                    newInTemp.RemoveAt(0)
                End While
                ' The current outer is dropped from the list and its original is erased. This
                ' happens only when it had at least one island.
                outerents.RemoveAt(0)
                currOuter.oricurve.Erase()


                ' Only X and Y are copied and every bulge is 0. Arcs were already segmented into
                ' points, so the straight segments approximate them.
                Dim newPs As New Polyline(joinedOuter.Count)
                For i As Integer = 0 To joinedOuter.Count - 1
                    newPs.AddVertexAt(i, New Point2d(joinedOuter.Item(i).X, joinedOuter.Item(i).Y), 0, 0, 0)
                Next
                newPs.Layer = currOuter.oricurve.Layer

                ' Colour index 6 is magenta, which lets the generated polylines be filtered.
                newPs.ColorIndex = 6

                retents.Add(newPs)
            End If

            ' This runs for every outer, with or without islands, and removes it by ObjectId from
            ' both lists. outerents therefore shrinks on each pass, which guarantees the loop
            ' ends, and an outer that is also on the inner layer is never later joined into
            ' another outer.
            tlist = New List(Of TORTERIOCurve)
            For Each Outer As TORTERIOCurve In outerents
                If Outer.oricurve.ObjectId <> currOuter.oricurve.ObjectId Then
                    tlist.Add(Outer)
                End If

            Next
            outerents = tlist

            tlist = New List(Of TORTERIOCurve)
            For Each Inner As TORTERIOCurve In innerents
                If Inner.oricurve.ObjectId <> currOuter.oricurve.ObjectId Then
                    tlist.Add(Inner)
                End If
            Next
            innerents = tlist

        End While


        Return retents

    End Function

    ''' <summary>
    ''' Wraps each Curve and skips those that yield no points, such as single-vertex polylines. An
    ''' empty or missing input gives Nothing, not an empty list.
    ''' </summary>
    Private Function FilterCurves(ByVal ents As DBObjectCollection) As List(Of TORTERIOCurve)
        Dim retens As New List(Of TORTERIOCurve)
        If (ents Is Nothing = False AndAlso ents.Count > 0) Then
            For Each ent As Entity In ents
                If TypeOf ent Is Curve Then
                    Dim cur As Curve = ent
                    Dim newC As New TORTERIOCurve(cur, pSegmentTolerance)

                    If (newC.pnts Is Nothing = False AndAlso newC.pnts.Count > 0) Then
                        retens.Add(New TORTERIOCurve(cur, pSegmentTolerance))
                    End If
                End If
            Next
        Else
            retens = Nothing
        End If
        Return retens
    End Function

    ''' <summary>
    ''' Default 1.0 in drawing units; TORTERIOCurve shows how it is split for arc segmentation.
    ''' </summary>
    Dim pSegmentTolerance As Double = 1.0#
    Dim pOuterLayer As String = ""
    <Browsable(True), DisplayName("Outer border layer"),
    Description("Layer of the outer border / Layer der Außenkanten"),
    Category("Function-Details")>
    Public Property OuterLayer As String
        Get
            Return pOuterLayer
        End Get
        Set(value As String)
            pOuterLayer = value
        End Set
    End Property
    ''' <summary>
    ''' When this is blank, inner curves are taken from every layer, in both modes.
    ''' </summary>
    Dim pInnerLayer As String = ""
    <Browsable(True), DisplayName("Inner border layer"),
    Description("Layer of the inner border(can be left blank, in that case all islands found will be joined)" & vbCrLf &
                "Layer der Inselpolylinien (kann leer bleiben, in diesem Fall werden alle innenliegenden Polylinien verbunden)."),
    Category("Function-Details")>
    Public Property InnerLayer As String
        Get
            Return pInnerLayer
        End Get
        Set(value As String)
            pInnerLayer = value
        End Set
    End Property
    <Browsable(True), DisplayName("Segmentation accuracy"),
    Description("Accuracy for segmenting arcs / Segmentierungsabstand bei Bogen"),
    Category("Function-Details")>
    Public Property SegmentTolerance As Double
        Get
            Return pSegmentTolerance
        End Get
        Set(value As Double)
            pSegmentTolerance = value
        End Set
    End Property

    ''' <summary>
    ''' Compared with the curve's Area, so it is in square drawing units.
    ''' </summary>
    Dim pMaxSizeDelete As Double = 1.0#
    <Browsable(True), DisplayName("Max delete Area"),
    Description("Inner borders (original objects) smaller than this will be deleted (the new outline of course will include these deduction areas)." & vbCrLf &
                "Innenflächen (Originalobjekte) kleiner als diese Angabe hier werden entfernt (bei der Berechnung der Abzugsflächen für die neue Polylinie werden diese dennoch berücksichtigt)."),
    Category("Function-Details")>
    Public Property MaxSize_DeleteIsland As Double
        Get
            Return pMaxSizeDelete
        End Get
        Set(value As Double)
            pMaxSizeDelete = value
        End Set
    End Property
    ''' <summary>
    ''' When True, GenIslandByLayers pairs outers and islands only within each drawing group.
    ''' </summary>
    Dim pUseGroups As Boolean = False
    <Browsable(True), DisplayName("Use Groups"),
    Description("Search for Polys just inside groups" & vbCrLf &
                "Aussen und Innenfläche müssen in der selben Gruppe sein"),
    Category("Function-Details")>
    Public Property UseGroups As Boolean
        Get
            Return pUseGroups
        End Get
        Set(value As Boolean)
            pUseGroups = value
        End Set
    End Property


    ''' <summary>
    ''' Holds the source curve, its segmented point list and its area. tempdouble is scratch space
    ''' that SortbyShortestDist uses to cache the distance to the current outline.
    ''' </summary>
    Private Class TORTERIOCurve
        Public oricurve As Curve
        Public pnts As Point3dCollection
        Public tempdouble As Double
        Public Area As Double
        Private ent As Entity
        Private pSegmentTolerance As Double
        Sub New(ByVal tcurve As Curve, ByVal tol As Double)
            oricurve = tcurve

            If (TypeOf tcurve Is Polyline) Then
                ' A single-vertex polyline gets Nothing as its point list, and its Area stays 0.
                If (CType(tcurve, Polyline).NumberOfVertices = 1) Then
                    pnts = Nothing
                    Exit Sub
                End If
            End If

            ' The segmentation helper receives a tenth of the tolerance and the tolerance itself;
            ' with the default of 1.0 these are 0.1 and 1.0.
            pnts = CurveToPoints_SegArcsOnly(tcurve, tol / 10, tol)
            Area = oricurve.Area
        End Sub
    End Class

    ''' <summary>
    ''' A selection sort by descending Area that empties the list passed in, so callers must use the
    ''' returned list. On ties the earlier entry comes first, because a candidate replaces the
    ''' current best only if its area is strictly larger.
    ''' </summary>
    Private Function SortBySize(ByVal ents As List(Of TORTERIOCurve)) As List(Of TORTERIOCurve)
        Dim retents As New List(Of TORTERIOCurve)
        Dim longestCur As TORTERIOCurve = Nothing
        If (ents Is Nothing = False AndAlso ents.Count > 0) Then
            While ents.Count > 0
                longestCur = Nothing
                For Each C As TORTERIOCurve In ents
                    If (longestCur Is Nothing) Then
                        longestCur = C
                    ElseIf (longestCur.Area < C.Area) Then
                        longestCur = C
                    End If
                Next

                retents.Add(longestCur)
                ents.Remove(longestCur)

            End While
        Else
            retents = Nothing
        End If
        Return retents
    End Function

    ''' <summary>
    ''' Caches each island's distance in tempdouble, then selection-sorts the islands ascending by
    ''' that distance. Like SortBySize, it empties the list passed in.
    ''' </summary>
    Private Function SortbyShortestDist(ByVal outerArPnts As Point3dCollection, ByVal islands As List(Of TORTERIOCurve)) As List(Of TORTERIOCurve)
        Dim retents As New List(Of TORTERIOCurve)
        Dim shortestCur As TORTERIOCurve = Nothing
        Dim minDist As Double = Double.MaxValue

        Dim tempDist As Double
        For Each C As TORTERIOCurve In islands
            tempDist = shortestdist(outerArPnts, C.pnts)
            C.tempdouble = tempDist
        Next

        While islands.Count > 0
            shortestCur = Nothing
            minDist = Double.MaxValue

            For Each C As TORTERIOCurve In islands
                Dim dist As Double = C.tempdouble

                ' An island every connection of which cuts the outline (MaxValue) still comes last.
                If dist < minDist OrElse shortestCur Is Nothing Then
                    minDist = dist
                    shortestCur = C
                End If
            Next
            retents.Add(shortestCur)
            islands.Remove(shortestCur)


        End While
        Return retents
    End Function

    ''' <summary>
    ''' Finds the smallest 2D distance between any vertex of AR1 and any vertex of ar2 whose
    ''' connecting segment doesCutPoly reports as not cutting AR1. Only vertices are compared, not
    ''' edge points. For example, outline vertex (0,0) and island vertex (3,4) give 5. If every
    ''' connecting segment cuts AR1, the result is Double.MaxValue.
    ''' </summary>
    Private Function shortestdist(ByVal AR1 As Point3dCollection, ByVal ar2 As Point3dCollection) As Double
        Dim RetVal As Double = Double.MaxValue
        For Each p1 As Point3d In AR1
            For Each p2 As Point3d In ar2
                Dim newdist As Double = mmath.GetDist2d(p1, p2)
                If newdist < RetVal Then
                    If (mmath.doesLineCutPoly(AR1, p1, p2) = False) Then
                        RetVal = newdist
                    End If
                End If
            Next
        Next

        Return RetVal
    End Function

End Class

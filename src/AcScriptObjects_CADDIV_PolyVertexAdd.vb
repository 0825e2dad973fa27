' Lets the user add vertices to a lightweight polyline one at a time by picking a segment and
' dragging the new vertex into place. executeFunction locks the document, opens one transaction
' and asks for a curve. It then calls VertexAdd in a loop, redrawing after each insertion, and
' commits once when the loop stops; the lock and transaction are disposed in Finally. VertexAdd
' maps the picked point to a segment, builds a temporary three-vertex polyline over that segment
' and lets myJig drag its middle vertex; on acceptance it inserts a vertex into the real polyline
' at the dragged position. The class also keeps its own copies of the tree icons, loaded from
' resources when constructed.
#If CONFIG <> "Libre" Then

Imports CBox.EnumTools
Imports CBox.CBoxBase
Imports CBox.CBoxConstants
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

<Serializable()>
Public Class AcScriptObjects_CADDIV_PolyVertexAdd
    Inherits CBoxBase

    Private pLayerName As String = ""
	Public Sub New()
		' A missing resource is swallowed and leaves the icon Nothing, so the getter then returns
		' Nothing.
		If pUserDef_FunctionTreeIconImageSmall Is Nothing Then
			Try
				pUserDef_FunctionTreeIconImageSmall = My.Resources.PLINEcloseByLayer_16x16
			Catch ex As Exception
			End Try
		End If

		If pUserDef_FunctionTreeIconImageLarge Is Nothing Then
			Try
				pUserDef_FunctionTreeIconImageLarge = My.Resources.PLINEcloseByLayer_32x32
			Catch ex As Exception
			End Try
		End If
	End Sub

    <System.ComponentModel.Browsable(True)>
    <System.Xml.Serialization.XmlIgnore()>
    <System.ComponentModel.DisplayName(vbTab & vbTab & "Function Tree-IconImage small")>
    <System.ComponentModel.Description("Icon for function/node in tree")>
    <System.ComponentModel.Category("Global")>
    <System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
	Public Overrides Property UserDef_FunctionTreeIconImageSmall As Drawing.Image
		Set(value As Drawing.Image)
			Dim x As Drawing.Image = pUserDef_FunctionTreeIconImageSmall
			pUserDef_FunctionTreeIconImageSmall = value
			' The image is kept both here and in the base class so the override's getter and the
			' base see the same value.
			MyBase.UserDef_FunctionTreeIconImageSmall = value
		End Set
		Get
			Return pUserDef_FunctionTreeIconImageSmall
		End Get
	End Property

	<System.ComponentModel.Browsable(True)>
	<System.Xml.Serialization.XmlIgnore()>
	<System.ComponentModel.DisplayName(vbTab & vbTab & "Function Tree-IconImage small")>
	<System.ComponentModel.Description("Icon for function/node in tree (preview in popup)")>
	<System.ComponentModel.Category("Global")>
	<System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
	Public Overrides Property UserDef_FunctionTreeIconImageLarge As Drawing.Image
		Set(value As Drawing.Image)
			Dim x As Drawing.Image = pUserDef_FunctionTreeIconImageLarge
			pUserDef_FunctionTreeIconImageLarge = value
			MyBase.UserDef_FunctionTreeIconImageLarge = value
		End Set
		Get
			Return pUserDef_FunctionTreeIconImageLarge
		End Get
	End Property

    Private pUserDef_FunctionTreeIconImageSmall As System.Drawing.Image = Nothing
	Private pUserDef_FunctionTreeIconImageLarge As System.Drawing.Image = Nothing

	Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Polylinien Vertex hinzufügen (manuell)"
            Else
                Return "Polyline add vertex (manual)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return AcScriptItemGroupName & ": " & vbCrLf & "Polylinien Vertex hinzufügen (manuell, Ziegen Segement und neuer Punkt)"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Polyline add vertex (manual, show segement and then new vertex)"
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
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Polylinien Vertex hinzufügen (manuell)"
            Else
                Return "Polyline add vertex (manual)"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strReturn As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            strReturn = "Diese Funktion fügt einer Polylinie einen Vertex hinzu (manuell)."
            strReturn &= vbCrLf & vbCrLf & "Dazu zeigt man die Polylinie bei dem Segment, in welchem man einen Vertex einfügen will und zeigt dann die neue Position."
        Else
            strReturn = "This function lets the user add a new vertex to a segment of a polyline (manualy)."
            strReturn &= vbCrLf & vbCrLf & "Therefor select a segment of the polyline and in the next step show the destination position of the new vertex."
        End If
        Return strReturn
    End Function

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim returnValue As Boolean = False

        Try

            returnValue = True
        Catch ex As Exception
            Dim e As Exception = ex
        End Try

        Return returnValue
    End Function

	Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
		'========= Variable declaration =================
		Dim returnValue As Boolean = True
		Dim AcadDocLock As DocumentLock = Nothing
		Dim trAct As Transaction = Nothing

        '======== Transaction start =====================
        If String.IsNullOrEmpty(pLayerName) Then
            pLayerName = "*"
        End If
		Try
			' The lock and transaction span the whole loop, so every vertex added in this call is
			' committed together. If an exception reaches the Catch, the transaction is disposed
			' without Commit and all of them are discarded.
			AcadDocLock = AcadDoc.LockDocument
			trAct = AcadDoc.TransactionManager.StartTransaction

			Dim zeilu As String = ""
			If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
				zeilu = "Polylinie wählen: "
			Else
				zeilu = "Select polyline: "
			End If
			' The curve is opened for read; VertexAdd upgrades it to write only when a vertex is
			' actually inserted.
			Dim SelCurve As Curve = TORTERIOAcadConn.TORTERIOAcTools.selectSingleCurve(trAct, AcadDoc, zeilu, OpenMode.ForRead, False)
			' Each loop pass adds one vertex. The loop ends when VertexAdd returns False because
			' the point prompt or the drag was not accepted or an error was logged. With no
			' selection nothing is committed and True is still returned.
			If SelCurve IsNot Nothing Then
                Do While VertexAdd(trAct, AcadDoc, SelCurve)
                    ' Redraws the curve so the vertex just inserted is visible before the next
                    ' segment pick.
                    SelCurve.Draw()
                Loop
				trAct.Commit()
			End If

			' --- Ending the transaction ---
			returnValue = True

		Catch ex As Exception
			If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Schließen von Polyline(n)", ex)
			Else
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error closing polyline(s)", ex)
			End If
			returnValue = False
		Finally
            If trAct IsNot Nothing Then trAct.Dispose()
            If AcadDocLock IsNot Nothing Then
                AcadDocLock.Dispose()
            End If
		End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns True after inserting one vertex, and False when the point prompt or the drag is not
    ''' accepted or any step throws. Errors are logged, not rethrown.
    ''' </summary>
    Public Shared Function VertexAdd(ByRef TrAct As Transaction,
                                            ByRef AcadDoc As Document,
                                            ByRef Curve As Curve) As Boolean

		'========= Variable declaration =================
		Dim returnValue As Boolean = False
		Dim acEd As Editor = AcadDoc.Editor
        Dim acDB As Database = AcadDoc.Database
        Dim PLnew As Polyline = Nothing

        Try

			Dim PLvor As Point3d
			' The Curve is converted to Polyline here; a selected curve of another type throws,
			' which the Catch logs and turns into False, ending the loop.
			Dim PL As Polyline = Curve
			Dim res2 = False
			Dim zeilu As String = ""
			If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
				zeilu = "Punkt auf Element zeigen: "
			Else
				zeilu = "Point on Segment: "
			End If
			' res2 reports whether a point was accepted; if not, nothing is changed and False is
			' returned.
			TORTERIOAcadConn.TORTERIOAcTools.getPoint(acEd, zeilu, PLvor, res2, 512, False)
			If res2 = True Then
				' The picked point comes back in UCS coordinates and is converted to world
				' coordinates, which GetClosestPointTo and GetParameterAtPoint work in.
				PLvor = PLvor.TransformBy(acEd.CurrentUserCoordinateSystem)
				Dim precisPt = PL.GetClosestPointTo(PLvor, False)
				Dim paramStartGrip = PL.GetParameterAtPoint(precisPt)
                ' The integer part of the parameter is the index of the segment's start vertex, so
                ' the new vertex goes one past it. For example, a pick at parameter 2.4 lies on
                ' the segment from vertex 2 to 3 and gives gripIndex 3. A pick exactly on vertex 2
                ' (parameter 2.0) also gives 3 and splits the segment that starts there.
                Dim gripIndex As Integer = CInt(Int(paramStartGrip + 1))
                ' The end width of the segment that is split (gripIndex - 1; gripIndex itself is past the
                ' last vertex on the closing segment of a closed polyline).
                Dim BreiteAkt = PL.GetEndWidthAt(gripIndex - 1)

                ' The picked X and Y, not the closest point on the curve, seed the new vertex; Z
                ' is dropped.
                Dim PntP2d As New Point2d(PLvor.X, PLvor.Y)

                PLnew = New Polyline

                ' Fill a dummy polyline to create new vertex number 1
                PLnew.AddVertexAt(0, PL.GetPoint2dAt(gripIndex - 1), 0, 0, 0)
                ' Each AddVertexAt(0, ...) prepends, so after the three calls the order is segment
                ' end, picked point, segment start. This leaves the picked point at index 1, the
                ' index myJig drags.
                PLnew.AddVertexAt(0, PntP2d, 0, 0, 0)
                ' gripIndex equals the vertex count when the segment is the closing one of a
                ' closed polyline, e.g. parameter 3.5 on four vertices gives 4, so that segment
                ' ends at vertex 0.
                If gripIndex >= PL.NumberOfVertices Then
                    PLnew.AddVertexAt(0, PL.GetPoint2dAt(0), 0, 0, 0)
                Else
                    PLnew.AddVertexAt(0, PL.GetPoint2dAt(gripIndex), 0, 0, 0)
                End If

                ' PLnew is never added to the database; it only serves as the dragged preview and
                ' is disposed in Finally.
                Dim jig As New myJig(PLnew)

                ' Escape during the drag inserts nothing and ends the loop.
                If acEd.Drag(jig).Status <> PromptStatus.OK Then Return False

                ' The polyline was opened for read; on later loop passes it is already
                ' write-enabled, so the upgrade is done only once.
                If PL.IsWriteEnabled = False Then
                    PL.UpgradeOpen()
                End If

                ' Bulge 0 on the new vertex and on the one before it makes both new segments
                ' straight; the new vertex takes the segment's end width as its start and end width.
                PL.AddVertexAt(gripIndex, PntP2d, 0, BreiteAkt, BreiteAkt)
                PL.SetBulgeAt(gripIndex - 1, 0)

                ' The vertex was inserted at the picked point and is now moved to where the drag
                ' ended, read back from the preview's vertex 1 that myJig updated.
                PL.SetPointAt(gripIndex, PLnew.GetPoint2dAt(1))

                returnValue = True
            End If

        Catch ex As Exception
			If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Polylinienbearbeitung", ex)
			Else
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error modifying the polyline", ex)
			End If
        Finally
            If PLnew IsNot Nothing Then
                If Not PLnew.IsDisposed Then
                    PLnew.Dispose()
                End If
            End If
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Drags one vertex of a polyline while AutoCAD redraws the preview as the cursor moves. Each
    ''' sampled point is written to the vertex at pIndex, and any non-OK point input cancels the
    ''' drag.
    ''' </summary>
    Public Class myJig
        Inherits EntityJig

        Private pIndex As Integer = 1
        Private pVertPnt As Point3d


        Public Sub New(ByRef Poly As Polyline)
            MyBase.New(Poly)
            ' Seeding with the vertex's current position makes a first sample at that same spot
            ' report NoChange.
            pVertPnt = Poly.GetPoint3dAt(pIndex)
        End Sub

        Protected Overrides Function Sampler(ByVal prompts As JigPrompts) As SamplerStatus

            Dim returnValue = SamplerStatus.NoChange

            Dim PntRes = SubSampler2(prompts)

            If PntRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                ' An unchanged point returns NoChange, so the preview is not updated for cursor
                ' samples that did not move.
                If pVertPnt = PntRes.Value Then
                    returnValue = SamplerStatus.NoChange
                Else
                    pVertPnt = PntRes.Value
                    BaseEnt.SetPointAt(pIndex, New Point2d(pVertPnt.X, pVertPnt.Y))
                    returnValue = SamplerStatus.OK
                End If

            Else
                ' Escape or other non-OK input returns Cancel, which makes Drag in VertexAdd
                ' return a non-OK status.
                returnValue = SamplerStatus.Cancel
            End If

            Return returnValue
        End Function

        Protected Overrides Function Update() As Boolean
            Try
                ' Writes the last sampled point again; a failure returns False instead of throwing
                ' out of the drag.
                BaseEnt.SetPointAt(pIndex, New Point2d(pVertPnt.X, pVertPnt.Y))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public ReadOnly Property BaseEnt As Polyline
            Get
                Return Entity
            End Get
        End Property

        Public Function SubSampler2(ByRef prompts As JigPrompts) As PromptPointResult
            Dim pointOpts As New JigPromptPointOptions
            ' Typed 3D coordinates are accepted but only X and Y are used; Enter with no point is
            ' not accepted as a response.
            pointOpts.UserInputControls = UserInputControls.Accept3dCoordinates Or
                                            UserInputControls.NoZeroResponseAccepted
            pointOpts.Message = vbCrLf & "Neue Position: "
            Return prompts.AcquirePoint(pointOpts)
        End Function

    End Class
End Class
#End If

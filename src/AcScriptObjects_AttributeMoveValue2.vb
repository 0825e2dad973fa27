Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Autodesk
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.LayerState
Imports System.Windows.Forms
Imports System.Drawing
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors


<System.Serializable()> Public Class AcScriptObjects_AttributeMoveValue2 : Inherits CBoxBase

	Sub New()
		'my default icons to replace default of basefunction
		If pUserDef_FunctionTreeIconImageSmall Is Nothing Then
			' A missing resource leaves the field Nothing instead of making construction fail.
			Try : pUserDef_FunctionTreeIconImageSmall = My.Resources.BlockAttMoveValue_16x16 : Catch ex As Exception : End Try
		End If
		If pUserDef_FunctionTreeIconImageLarge Is Nothing Then
			Try : pUserDef_FunctionTreeIconImageLarge = My.Resources.BlockAttMoveValue_32x32 : Catch ex As Exception : End Try
		End If
	End Sub


	''' <summary>Name of Function as shown to user. The name should be short (suitable for button/menu labeling), however not to short by being meaningless, not to long to be fully shown to user. For tooltip and  reports, additionally to the Name, also see the Description. So you please supply the name according to the current language-setting in the sourcecode.</summary>
	Public Overrides ReadOnly Property AcScriptItemName() As String
		Get
			' Only a language code starting with "DE" gives German text; every other code gets
			' English.
			If LanguageCodeShort.ToUpper().StartsWith("DE") = True Then
				Return "Attributwert übertragen (zu Block mit gleichem Einfügepunkt)"
			Else
				Return "Copy attribute value (to block with same insertionpoint)"
			End If
		End Get
	End Property

	''' <summary>Description of the function specifying what it does, shown to the user (in tooltip and in sourcecode). So you please supply the description according to the current language-setting in the sourcecode.</summary>
	Public Overrides ReadOnly Property AcScriptItemDescription() As String
		Get
			If LanguageCodeShort.ToUpper().StartsWith("DE") = True Then
				Return AcScriptItemGroupName & ": " & vbCrLf _
					& "Attributwert von Block A zu gleichnamigem Attribut in Block B kopieren (wenn Block B gleichen Einfügepunkt wie Block A hat)"
			Else
				Return AcScriptItemGroupName & ": " & vbCrLf _
					& "Copy value of Attribute in block A to the attribute (with the same name) in block B (if block B has the same insertion point as block A)"
			End If
		End Get
	End Property

	''' <summary>Group-Name where the function/item belongs to. For groupnames search for appropriate constant with groupname. If no suitable group exists, then introduce a new group-name</summary>
	Public Overrides ReadOnly Property AcScriptItemGroupName() As String
		Get
			' The group name is picked by the numeric language code, so it follows the same
			' language setting as the texts.
			Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCKATT(LanguageCodeAsInt)
		End Get
	End Property

	Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
		Get
			If LanguageCodeShort.ToUpper().StartsWith("DE") = True Then
				Return "Attributwert übertragen (zu Block mit gleichem Einfügepunkt)"
			Else
				Return "Copy attribute value (to block with same insertionpoint)"
			End If
		End Get
	End Property


	Public Overrides Function AcScriptItemDescriptionsLong() As String

		Dim myDescription As String = ""

		If LanguageCodeShort.ToUpper().StartsWith("DE") = True Then
			myDescription = "Diese Funktion kopiert den Wert eines Attributes in Block A zum gleichnamigen Attribute in Block B (bei gleichem Einfügepunkt)."
			myDescription &= vbCrLf
			myDescription &= vbCrLf & "Es werden zu einem Block A die Blöcke mit gleichem Einfügepunkt gesucht und die Werte der gleichnamigen Attribute kopiert"
			myDescription &= vbCrLf
			myDescription &= vbCrLf & "Gefiltert wird nach Quellblöcken auf bestimmten Layern und Zielblöcke auf bestimmten Layern und Attributsbezeichnungen"
			myDescription &= vbCrLf & "Hat das Zielattribut keinen Wert, wir der Wert kopiert"
			myDescription &= vbCrLf & "Hat das Zielattribut einen anderen Wert als das Quellattribut, kann gewählt werden, ob überschreiben oder Warnmarkierung"
			myDescription &= vbCrLf & "Hat das Zielattribut den gleichen Wert wie das Quellattribut, bleibt alles erhalten."
		Else
			myDescription = "This function copyies values of attributes from a source block to attributes (with the same name) to desctination blocks, as long as they have the same insertion point."
			myDescription &= vbCrLf
			myDescription &= vbCrLf & "Only blocks according to blocknames (source and destination) will be handled as well as only attributes specified by it's filter setting."
			myDescription &= vbCrLf & "If a destination attribute value is empty the value from the source attribute will be copied."
			myDescription &= vbCrLf & "If a destination attribute values has a different value than the source attribute value, please select if the value should be transferred or a warning marker should be shown."
			myDescription &= vbCrLf & "If the source value is the same as the destination value, all stays as before"
		End If

		Return myDescription

	End Function

	'''' <summary>Icon for function/node in tree. You can set a value here which is different from default (DefaultScriptIcon from CBoxTreeview.imgListTreeMyCommands)</summary>
	<Browsable(True), XmlIgnore(), DisplayName(vbTab & vbTab & "Function Tree-IconImage small"), Description("Icon for function/node in tree"), CategoryAttribute("Global"), Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))> _
	Public Overrides Property UserDef_FunctionTreeIconImageSmall() As Drawing.Image
		'this is tricky. we have to override the property, to have it as browsable, serializable, editor etc.
		Get
			Return pUserDef_FunctionTreeIconImageSmall
		End Get
		Set(ByVal value As Drawing.Image)
			' oldValue is not used afterwards. The image is stored here and handed to the
			' base, and XmlIgnore keeps it out of XML serialization.
			Dim oldValue As Image = pUserDef_FunctionTreeIconImageSmall
			pUserDef_FunctionTreeIconImageSmall = value
			MyBase.UserDef_FunctionTreeIconImageSmall = value
		End Set
	End Property
	Private pUserDef_FunctionTreeIconImageSmall As Drawing.Image = Nothing

	'''' <summary>Icon for function/node in tree as presentation (bigger). You can set a value here which is different from default (DefaultScriptIcon from CBoxTreeview.imgListTreeMyCommands)</summary>
	<Browsable(True), XmlIgnore(), DisplayName(vbTab & vbTab & "Function Tree-IconImage large"), Description("Icon for function/node in tree (preview in popup)"), CategoryAttribute("Global"), Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))> _
	Public Overrides Property UserDef_FunctionTreeIconImageLarge() As Drawing.Image
		'this is tricky. we have to override the property, to have it as browsable, serializable, editor etc.
		Get
			Return pUserDef_FunctionTreeIconImageLarge
		End Get
		Set(ByVal value As Drawing.Image)
			Dim oldValue As Image = pUserDef_FunctionTreeIconImageLarge
			pUserDef_FunctionTreeIconImageLarge = value
			MyBase.UserDef_FunctionTreeIconImageLarge = value
		End Set
	End Property
	Private pUserDef_FunctionTreeIconImageLarge As Drawing.Image = Nothing

	''' <summary>Date when the function was introduced as String (yyyy-mm-dd)</summary>
	Public Overrides ReadOnly Property DateFunctionIntroduction() As String
		Get
			Return "2019-03-25"
		End Get
	End Property

	''' <summary>Date as String (yyyy-mm-dd) when the function was last updated/changed. If no update/change has been done so far, leave this value just like it is (=date of introduction of function). Set new date whenever this function gets changed!!!</summary>
	Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
		Get
			Return "2019-03-25"
		End Get
	End Property

	''' <summary>Is called immediately after the Assembly was loaded, so can be used for some startup operations. You may init stuff here or leave it like this (return true)</summary>
	Public Overrides Function initAssembly(ByVal Path As String) As Boolean
		Dim myOK As Boolean = False
		Try
			'here we can do some init stuff if required, once on startup after assembly load
			'if all init done without error, return TRUE. FALSE will result in non executable function (in Classbox but also in AutoCAD)

			'here yuou may store anything usefull, like path of CBox_CAD-assemblies
			'But please do not do AutoCAD-stuff here !!! Commands, Events, Dialogs, anything... you're still out of contect of an activated Document and an AcEditor

			myOK = True

		Catch ex As Exception
		End Try
		Return myOK
	End Function

	''' <summary>
	''' Checks all five filters, collects source and destination references, and copies
	''' attributes between pairs at the same insertion point. Returns False if any check, the
	''' selection or the transfer fails.
	''' </summary>
	Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
		Dim myOK As Boolean = True

		'parameter checks

		If myOK = True Then
			' A filter of only spaces counts as undefined. The checks stop at the first
			' failure, so only one message is shown.
			If String.IsNullOrEmpty(pBlkNameSourceFilter.Trim()) = True Then
				myOK = False
				If LanguageCodeShort.ToUpper().StartsWith("DE") = True Then
					AcSendMessage(vbCrLf & "'Source BlockName Filter' nicht definiert, Funktion abgebrochen.", True, False, True)
				Else
					AcSendMessage(vbCrLf & "'Source BlockName Filter' not defined, function cancelled.", True, False, True)
				End If
			End If
		End If
		If myOK = True Then
			If String.IsNullOrEmpty(pLayNameSourceFilter.Trim()) = True Then
				myOK = False
				If LanguageCodeShort.ToUpper().StartsWith("DE") = True Then
					AcSendMessage(vbCrLf & "'Source BlockLayer Filter' nicht definiert, Funktion abgebrochen.", True, False, True)
				Else
					AcSendMessage(vbCrLf & "'Source BlockLayer Filter' not defined, function cancelled.", True, False, True)
				End If
			End If
		End If
		If myOK = True Then
			If String.IsNullOrEmpty(pBlkNameDestFilter.Trim()) = True Then
				myOK = False
				If LanguageCodeShort.ToUpper().StartsWith("DE") = True Then
					AcSendMessage(vbCrLf & "'Dest BlockName Filter' nicht angegeben, Funktion abgebrochen.", True, False, True)
				Else
					AcSendMessage(vbCrLf & "'Dest BlockName Filter' not defined, function cancelled.", True, False, True)
				End If
			End If
		End If
		If myOK = True Then
			If String.IsNullOrEmpty(pLayNameDestFilter.Trim()) = True Then
				myOK = False
				If LanguageCodeShort.ToUpper().StartsWith("DE") = True Then
					AcSendMessage(vbCrLf & "'Dest BlockLayer Filter' nicht angegeben, Funktion abgebrochen.", True, False, True)
				Else
					AcSendMessage(vbCrLf & "'Dest BlockLayer Filter' not defined, function cancelled.", True, False, True)
				End If
			End If
		End If
		If myOK = True Then
			If String.IsNullOrEmpty(pAttNameFilter.Trim()) = True Then
				myOK = False
				If LanguageCodeShort.ToUpper().StartsWith("DE") = True Then
					AcSendMessage(vbCrLf & "'AttributeName(s)' nicht angegeben, Funktion abgebrochen.", True, False, True)
				Else
					AcSendMessage(vbCrLf & "'AttributeName(s)' not defined, function cancelled.", True, False, True)
				End If
			End If
		End If

		If myOK = True Then
			Dim AcEd As Autodesk.AutoCAD.EditorInput.Editor = Nothing
			Dim docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
			Dim TrAct As Transaction = Nothing

			Try
				AcEd = AcadDoc.Editor
				' The lock is needed for writing to the database when the function is not run
				' from inside a command.
				docLock = AcadDoc.LockDocument()
				TrAct = AcadDoc.Database.TransactionManager.StartTransaction()

				Dim selSourceIDs As ObjectIdCollection = Nothing
				If myOK = True Then
					selSourceIDs = getSelectionSet_ByDynamicBlockNames(AcEd, TrAct, pBlkNameSourceFilter, pLayNameSourceFilter, False, False, "")
					' With no sources, myOK turns False and the destination selection and
					' transfer are skipped.
					If selSourceIDs Is Nothing OrElse selSourceIDs.Count = 0 Then
						If LanguageCodeShort.ToUpper().StartsWith("DE") = True Then
							AcSendMessage(vbCrLf & "Keine Blockeinfügungen (Quellblöcke) gefunden", True, False, True)
						Else
							AcSendMessage(vbCrLf & "No block-insertions (source blocks) found", True, False, True)
						End If
						myOK = False
					End If
				End If
				Dim selDestIDs As ObjectIdCollection = Nothing
				If myOK = True Then
					selDestIDs = getSelectionSet_ByDynamicBlockNames(AcEd, TrAct, pBlkNameDestFilter, pLayNameDestFilter, False, False, "")
					If selDestIDs Is Nothing OrElse selDestIDs.Count = 0 Then
						If LanguageCodeShort.ToUpper().StartsWith("DE") = True Then
							AcSendMessage(vbCrLf & "Keine Blockeinfügungen (Zielblöcke) gefunden", True, False, True)
						Else
							AcSendMessage(vbCrLf & "No block-insertions (dest blocks) found", True, False, True)
						End If
						myOK = False
					End If
				End If

				' Both ';' and ',' separate names. Items are not trimmed, so a space after a
				' separator becomes part of the name, and a trailing separator adds an empty
				' item that matches no named tag.
				Dim AttNameFilterArr() As String = pAttNameFilter.Replace(";", ",").Split(","c)


				If myOK = True Then
					'loop thru blocks

					'get all List-Items from Objecid-Collection SourceBreakBlocks
					Dim mySourceBlkCol As New List(Of myBlRefItem)
					' Both lists are built in full before pairing, so each reference is opened
					' once here rather than once per comparison.
					For Each ID As ObjectId In selSourceIDs
						mySourceBlkCol.Add(New myBlRefItem(TrAct, ID))
					Next

					Dim myDestBlkCol As New List(Of myBlRefItem)
					For Each ID As ObjectId In selDestIDs
						myDestBlkCol.Add(New myBlRefItem(TrAct, ID))
					Next

					'loop thru source and search destination if existing and transfer data if both have equal insert point
					For Each mySource As myBlRefItem In mySourceBlkCol
						'loop through all dest blocks to find match of insert
						For Each myDest As myBlRefItem In myDestBlkCol

							' Positions are compared in 3D, so blocks with equal X and Y but
							' different Z do not pair. The tolerance is 0.0001 drawing units:
							' (10,5,0) and (10.00005,5,0) are 0.00005 apart and pair. Every
							' source is tested against every destination, so one source can
							' feed several stacked destinations.
							If mySource.tInsPnt.DistanceTo(myDest.tInsPnt) <= 0.0001 Then
								'sourci and destination block are at same location, now transfer attributes
								mySource.transferAttTo(TrAct, myDest, AttNameFilterArr, pAttValOverwrite, pAttValWarning)
							End If
						Next

					Next

					' This is the only commit. Every earlier exit leaves the transaction
					' uncommitted, so disposing it in Finally discards all changes.
					TrAct.Commit()

				End If
			Catch ex As Exception
				If LanguageCodeShort.ToUpper().StartsWith("DE") = True Then
					TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Übertragen von Attributswerten.", ex)
				Else
					TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error transferring attribute values.", ex)
				End If
				myOK = False
			Finally
				' The transaction is disposed before the document lock, so it ends while the
				' document is still locked.
				If TrAct IsNot Nothing Then
					TrAct.Dispose()
					TrAct = Nothing
				End If
				If docLock IsNot Nothing Then
					docLock.Dispose()
					docLock = Nothing
				End If
			End Try
		End If

		Return myOK

	End Function


	'the function parameters below

	<Browsable(True), DefaultValue("*"), DisplayName("Source BlockName Filter"), Description("Name(s) of source Blockname to get attribute values from (wildchar allowed)." & vbCr & "Quellblockname(n) Filter, aus welchen die Attributeswerte zu kopieren sind (WildChar zulässig)"), CategoryAttribute("Function-Details")> _
	Public Property BlkNameSourceFilter() As String
		Get
			Return pBlkNameSourceFilter
		End Get
		Set(ByVal value As String)
			pBlkNameSourceFilter = value
		End Set
	End Property
	Private pBlkNameSourceFilter As String = "*"


	<Browsable(True), DefaultValue("*"), DisplayName("Source BlockLayer Filter"), Description("Layername(s) of source Block to get attribute values from (wildchar allowed)." & vbCr & "Layernamen der Quellblöcke Filter, aus welchen die Attributeswerte zu kopieren sind (WildChar zulässig)"), CategoryAttribute("Function-Details")> _
	Public Property LayNameSourceFilter() As String
		Get
			Return pLayNameSourceFilter
		End Get
		Set(ByVal value As String)
			pLayNameSourceFilter = value
		End Set
	End Property
	Private pLayNameSourceFilter As String = "*"


	<Browsable(True), DefaultValue("*"), DisplayName("Dest BlockName Filter"), Description("Name(s) of destination Blockname to copy the attributes values to (wildchar allowed)." & vbCr & "Zielblockname(n) Filter, zu welchen die Attributeswerte hin zu kopieren sind (WildChar zulässig)"), CategoryAttribute("Function-Details")> _
	Public Property BlkNameDestFilter() As String
		Get
			Return pBlkNameDestFilter
		End Get
		Set(ByVal value As String)
			pBlkNameDestFilter = value
		End Set
	End Property
	Private pBlkNameDestFilter As String = "*"


	<Browsable(True), DefaultValue("*"), DisplayName("Dest BlockLayer Filter"), Description("Layername(s) of destination Block to get attribute values from (wildchar allowed)." & vbCr & "Layernamen der Zielblöcke Filter, aus welchen die Attributeswerte zu kopieren sind (WildChar zulässig)"), CategoryAttribute("Function-Details")> _
	Public Property LayNameDestFilter() As String
		Get
			Return pLayNameDestFilter
		End Get
		Set(ByVal value As String)
			pLayNameDestFilter = value
		End Set
	End Property
	Private pLayNameDestFilter As String = "*"


	<Browsable(True), DefaultValue("*"), DisplayName("AttributeName(s)"), Description("Name of the Attributes to be copied."), CategoryAttribute("Function-Details")> _
	Public Property AttNameFilter() As String
		Get
			Return pAttNameFilter
		End Get
		Set(ByVal value As String)
			pAttNameFilter = value
		End Set
	End Property
	Private pAttNameFilter As String = "*"

	<Browsable(True), DefaultValue(False), DisplayName("Att-Values overwrite"), Description("If destination attribute has a different value (and is not empty) then this flag defines it it should be overwritten." & vbCrLf & "Bestimmt, ob bestehende Attributwerte überschrieben werden sollen, wenn Ziel und Quelle ungleich sind (und Ziel nicht leer ist)"), CategoryAttribute("Function-Details")> _
	Public Property AttValOverwrite() As Boolean
		Get
			Return pAttValOverwrite
		End Get
		Set(ByVal value As Boolean)
			pAttValOverwrite = value
		End Set
	End Property
	''' <summary>
	''' With the default False, differing non-empty targets keep their value, and AttValWarning
	''' decides whether they get a marker.
	''' </summary>
	Private pAttValOverwrite As Boolean = False

	<Browsable(True), DefaultValue(False), DisplayName("Att-Values overwrite warning"), Description("If flag for overwrite is false, this this flag here is set to get a warning symbol (red circle)." & vbCrLf & "Wenn Attribute nicht überschrieben werden dürfen, dann bestimmt dieses Flag, ob ein Warnsymbol zu zeichnen ist (roter Kreis)"), CategoryAttribute("Function-Details")> _
	Public Property AttValWarning() As Boolean
		Get
			Return pAttValWarning
		End Get
		Set(ByVal value As Boolean)
			pAttValWarning = value
		End Set
	End Property
	''' <summary>
	''' The marker only matters when AttValOverwrite is False; with overwriting on, no circle is
	''' drawn.
	''' </summary>
	Private pAttValWarning As Boolean = False

	''' <summary>
	''' Caches one block reference's id and insertion point, so the pairing loop compares points
	''' without reopening every block.
	''' </summary>
	Friend Class myBlRefItem
		Private tBlRefID As ObjectId
		''' <summary>
		''' This flag is kept per source item, so each source block gets at most one circle,
		''' however many destinations or attributes differ.
		''' </summary>
		Private tWarningShown As Boolean = False
		Friend tInsPnt As Geometry.Point3d

		Friend Sub New(ByRef TrAct As Transaction, ByRef ObjID As ObjectId)
			' An id that is not a BlockReference makes CType throw. The outer Catch then
			' reports it, and nothing of the run is committed.
			Dim BlRef As BlockReference = CType(TrAct.GetObject(ObjID, OpenMode.ForRead), BlockReference)
			tBlRefID = BlRef.ObjectId
			tInsPnt = BlRef.Position
		End Sub

		''' <summary>
		''' Copies the values of matching attributes from this block to the attribute with the
		''' same tag in DestItem. An empty target is filled, an equal one is left alone, and a
		''' differing one is overwritten or marked, depending on the flags.
		''' </summary>
		Friend Sub transferAttTo(ByRef TrAct As Transaction, ByRef DestItem As myBlRefItem, ByVal AttNameFilterArr As String(), ByVal overwrite As Boolean, ByVal warningMarker As Boolean)

			Dim SourceBlkRef As BlockReference = CType(TrAct.GetObject(tBlRefID, OpenMode.ForRead), BlockReference)
			If SourceBlkRef.AttributeCollection IsNot Nothing AndAlso SourceBlkRef.AttributeCollection.Count > 0 Then
				'loop thru all attributes of the selected blockreference to find specific attribute value
				For Each SourceAttRefID As ObjectId In SourceBlkRef.AttributeCollection
					' Invalid or erased attribute ids are skipped before opening, so GetObject
					' is not asked for them.
					If SourceAttRefID.IsValid = True AndAlso SourceAttRefID.IsErased = False Then
						Dim SourceAttRef As Autodesk.AutoCAD.DatabaseServices.AttributeReference = CType(TrAct.GetObject(SourceAttRefID, OpenMode.ForRead), AttributeReference)

						Dim SourceAttNameUC As String = SourceAttRef.Tag.ToUpper()
						Dim AttNameMatchesFilter As Boolean = False
						For Each filterItem As String In AttNameFilterArr
							' Pattern mode is used only when the item has '*' or '?'. Both
							' sides are upper-cased, so matching ignores case in either mode.
							If filterItem.Contains("*") OrElse filterItem.Contains("?") Then
								'pattern match
								If SourceAttNameUC Like filterItem.ToUpper Then AttNameMatchesFilter = True
							Else
								'name match
								If SourceAttNameUC = filterItem.ToUpper() Then AttNameMatchesFilter = True
							End If
							If AttNameMatchesFilter = True Then Exit For
						Next

						If AttNameMatchesFilter = True Then
							'get attribute in destination block to copy value from source

							'loop thru all attributes of the selected blockreference to find specific attribute value
							Dim DestAttRef As Autodesk.AutoCAD.DatabaseServices.AttributeReference = BlockRefGetAttRef(TrAct, DestItem.tBlRefID, SourceAttRef.Tag, OpenMode.ForWrite)
							' Nothing means the destination has no attribute with this tag,
							' and that attribute is skipped without a message.
							If DestAttRef IsNot Nothing Then
								' A value of only spaces counts as empty and is always filled,
								' whatever 'overwrite' is set to.
								If DestAttRef.TextString.Trim() = "" Then
									'if destination attribute has no value, copy always
									DestAttRef.TextString = SourceAttRef.TextString
								Else
									' Unlike the empty test, this comparison is exact: case
									' and surrounding spaces count as a difference.
									If DestAttRef.TextString = SourceAttRef.TextString Then
										'if destination has the same value, all ok
										Continue For

									ElseIf DestAttRef.TextString <> SourceAttRef.TextString Then
										'if destination has a different value
										If overwrite = True Then
											'overwrite values
											DestAttRef.TextString = SourceAttRef.TextString
										Else
											'no overwrite, so warning symbol if required
											If warningMarker = True AndAlso tWarningShown = False Then
												' BlockId is the space that owns the source
												' reference, so the circle is added next to the
												' block in that space, not inside the block
												' definition.
												Dim BtrBlkRef As BlockTableRecord = CType(TrAct.GetObject(SourceBlkRef.BlockId, OpenMode.ForWrite), BlockTableRecord)
												Dim WarnCircle As New Circle()
												' The radius is the full X width of the source
												' extents, not half of it. Extents from X=100 to
												' X=104 give radius 4 and a circle 8 wide, so the
												' circle reaches past the block on both sides.
												WarnCircle.Radius = SourceBlkRef.GeometricExtents.MaxPoint.X - SourceBlkRef.GeometricExtents.MinPoint.X
												WarnCircle.Center = SourceBlkRef.Position
												' A fixed colour index is used, so the marker's
												' colour does not depend on the layer.
												WarnCircle.Color = Colors.Color.FromColorIndex(ColorMethod.ByAci, 10)
												BtrBlkRef.AppendEntity(WarnCircle)
												TrAct.AddNewlyCreatedDBObject(WarnCircle, True)

												tWarningShown = True
											End If

										End If

									End If

								End If

							End If

						End If
					End If

				Next

			End If
		End Sub


	End Class

End Class

' Copies the text of one attribute into another inside every block reference whose name matches a
' filter, and can then clear the source or write the destination's old text back into it, giving a
' swap. The name and description properties pick German text when the short language code starts
' with "DE" and English otherwise. executeFunction first checks the filter and both tags, then
' locks the document and selects the matching blocks. It edits every match in one transaction,
' commits once, and always disposes the transaction and then the lock. The user settings sit in
' private fields exposed as browsable properties that executeFunction reads.
Imports System
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Drawing
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOFileAsString
Imports TORTERIO.TORTERIOTools.TORTERIOStringLib

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Windows
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.UI

Imports CBox_BASE

<Serializable()> _
Public Class AcScriptObjects_AttributeMoveValue
	Inherits CBox_BASE.CBoxBase

	Public Overrides ReadOnly Property AcScriptItemName() As String
		Get
			' The prefix test ignores case, so any code starting with "de" or "DE" gets German and
			' every other code falls back to English.
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return "Attributwert übertragen"
			Else
				Return "Transfer attribute value"
			End If
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemDescription() As String
		Get
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return AcScriptItemGroupName & ": " & vbCrLf & "Attributwert von Attribut A zu Attribut B verschieben"
			Else
				Return AcScriptItemGroupName & ": " & vbCrLf & "Move value from Attribute A to Attribute B"
			End If
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemGroupName() As String
		Get
			' The group name comes from a shared constants table indexed by the numeric language
			' code, so it follows the same language setting as the texts above.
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
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return "Attributwert übertragen"
			Else
				Return "Transfer attribute value"
			End If
		End Get
	End Property
	''' <summary>
	''' Builds the multi-line help text by appending lines, with empty lines between the paragraphs.
	''' </summary>
	Public Overrides Function AcScriptItemDescriptionsLong() As String
		Dim FunctionDescription As String = ""

		If LanguageCodeShort.ToUpper.StartsWith("DE") Then
			FunctionDescription = "Diese Funktion überträgt den Wert eines Attributes A zum Attribute B (innerhalb der Block-Einfügung)."
			FunctionDescription &= vbCrLf
			FunctionDescription &= vbCrLf & "Es wird nach Blöcken gesucht, die dem Blocknamenfilter entsprechen. Dieser Filter kann aus einem einzelnen Namen bestehen, oder aus Mehrfachangaben (sollten diese durch ';' getrennt sein, bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden."
			FunctionDescription &= vbCrLf
			FunctionDescription &= vbCrLf & "Innerhalb jedes dieser gefundenen Blöcke wird der Wert von Attribute-Source nach Attribute-Dest übertragen"
			FunctionDescription &= vbCrLf & "Wenn angegeben wird Attribute-Source nachfolgend geleert."
			FunctionDescription &= vbCrLf & "Optional kann auch der Wert von Attribute B zurückübertragen werden zu Attribut A"
			FunctionDescription &= vbCrLf
			FunctionDescription &= vbCrLf & "Existiert eines der beiden angegebenen Attribute nicht, wird diese Block-einfügung übersprungen."

		Else
			FunctionDescription = "This function transfers a value from attribute A to attribute B (within the block-insertion)."
			FunctionDescription &= vbCrLf
			FunctionDescription &= vbCrLf & "It will search for block-insertions defined by blockname-filter. This filters can have single names as well as multiple names separated by ';' and can also contain wild-char ';' and '?'."
			FunctionDescription &= vbCrLf
			FunctionDescription &= vbCrLf & "Within each of the block-insertions found the value from Attribute-Source will be transferred to Attribute-Dest"
			FunctionDescription &= vbCrLf & "If defined the Attribute-Source will be cleaned."
			FunctionDescription &= vbCrLf & "Optionl the value of attribute B can also be back transferred to attribute A."
			FunctionDescription &= vbCrLf
			FunctionDescription &= vbCrLf & "If a block-insertion does not contain both attributes the block will be ignored."

		End If
		Return FunctionDescription
	End Function

	''' <summary>
	''' Backing fields for the tree icons, filled from the resources in the constructor and
	''' replaceable through the properties below.
	''' </summary>
	Private pUserDef_FunctionTreeIconImageSmall As Image = Nothing
	Private pUserDef_FunctionTreeIconImageLarge As Image = Nothing
	<Browsable(True)> _
	<XmlIgnore()> _
	<DisplayName(vbTab & vbTab & "Function Tree-IconImage small")> _
	<Description("Icon for function/node in tree")> _
	<Category("Global")> _
	<Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))> _
	Public Overrides Property UserDef_FunctionTreeIconImageSmall() As Image
		Get
			Return Me.pUserDef_FunctionTreeIconImageSmall
		End Get
		Set(ByVal Value As Image)
			Dim oldValue As Image = pUserDef_FunctionTreeIconImageSmall
			Me.pUserDef_FunctionTreeIconImageSmall = Value
			' The base class also gets the new image, so it and this field keep the same icon.
			MyBase.UserDef_FunctionTreeIconImageSmall = Value
		End Set
	End Property
	<Browsable(True)> _
	<XmlIgnore()> _
	<DisplayName(vbTab & vbTab & "Function Tree-IconImage large")> _
	<Description("Icon for function/node in tree (preview in popup)")> _
	<Category("Global")> _
	<Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))> _
	Public Overrides Property UserDef_FunctionTreeIconImageLarge() As Image
		Get
			Return Me.pUserDef_FunctionTreeIconImageLarge
		End Get
		Set(ByVal Value As Image)
			Dim oldValue As Image = pUserDef_FunctionTreeIconImageLarge
			Me.pUserDef_FunctionTreeIconImageLarge = Value
			MyBase.UserDef_FunctionTreeIconImageLarge = Value
		End Set
	End Property

	''' <summary>
	''' Reports success. The Path argument is not read, and nothing inside the Try can fail.
	''' </summary>
	Public Overrides Function initAssembly(ByVal Path As String) As Boolean
		Dim ret As Boolean = False
		Try

			ret = True
		Catch ex As Exception
		End Try
		Return ret
	End Function

	''' <summary>
	''' Loads the 16x16 and 32x32 resource images; if loading fails, the exception is swallowed and
	''' that icon stays Nothing.
	''' </summary>
	Public Sub New()
		If pUserDef_FunctionTreeIconImageSmall Is Nothing Then
			Try
				pUserDef_FunctionTreeIconImageSmall = My.Resources.BlockAttMoveValue_16x16
			Catch ex As Exception
			End Try
		End If
		If pUserDef_FunctionTreeIconImageLarge Is Nothing Then
			Try
				pUserDef_FunctionTreeIconImageLarge = My.Resources.BlockAttMoveValue_32x32
			Catch ex As Exception
			End Try
		End If
	End Sub

	''' <summary>
	''' Each check runs only if the previous one passed, so only the first missing setting is
	''' reported, and a value of only spaces counts as missing. Returns False on any cancel, on an
	''' empty selection or on an exception.
	''' </summary>
	Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
		Dim ret As Boolean = True
		If ret Then
			If String.IsNullOrEmpty(pBlkNameFilter.Trim) Then
				ret = False
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					AcSendMessage(vbCrLf & "'BlockNameFilter' nicht definiert, Funktion abgebrochen.", True, False, True)
				Else
					AcSendMessage(vbCrLf & "'BlockNameFilter' not defined, function cancelled.", True, False, True)
				End If
			End If
		End If
		If ret Then
			If String.IsNullOrEmpty(pAttTagSource.Trim) Then
				ret = False
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					AcSendMessage(vbCrLf & "'Attributename Source' nicht angegeben, Funktion abgebrochen.", True, False, True)
				Else
					AcSendMessage(vbCrLf & "'Attributename Source' not defined, function cancelled.", True, False, True)
				End If
			End If
		End If
		If ret Then
			If String.IsNullOrEmpty(pAttTagDestination.Trim) Then
				ret = False
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					AcSendMessage(vbCrLf & "'Attributename Destination' nicht angegeben, Funktion abgebrochen.", True, False, True)
				Else
					AcSendMessage(vbCrLf & "'Attributename Destination' not defined, function cancelled.", True, False, True)
				End If
			End If
		End If

		If ret Then
			Dim actEditor As Editor = Nothing
			Dim actDocLock As DocumentLock = Nothing
			Dim actTrans As Transaction = Nothing
			Try
				actEditor = AcadDoc.Editor
				' The document lock is held from here through the selection and all writes and is
				' released in Finally.
				actDocLock = AcadDoc.LockDocument

				' If nothing matches the filter, no transaction is started and the function
				' returns False after the message.
				Dim selSet As SelectionSet = getSelectionSet_ByBlockNames(actEditor, pBlkNameFilter, "*", False, False, "")
				If selSet Is Nothing OrElse selSet.GetObjectIds.Length = 0 Then
					If LanguageCodeShort.ToUpper.StartsWith("DE") Then
						AcSendMessage(vbCrLf & "Keine Blockeinfügungen gefunden", True, False, True)
					Else
						AcSendMessage(vbCrLf & "No block-insertions found", True, False, True)
					End If
					ret = False
				Else
					' All blocks are edited in this one transaction. If an exception happens
					' partway, Finally disposes it without a commit, so AutoCAD also discards the
					' changes already made to earlier blocks.
					actTrans = AcadDoc.Database.TransactionManager.StartTransaction()

					For Each objID As ObjectId In selSet.GetObjectIds

						' TryCast skips any selected object that is not a block reference.
						Dim br As BlockReference = TryCast(actTrans.GetObject(objID, OpenMode.ForRead), BlockReference)
						If br IsNot Nothing Then
							' A block with no attributes at all is skipped without a message,
							' unlike a block that lacks only one of the two tags.
							If br.AttributeCollection IsNot Nothing AndAlso br.AttributeCollection.Count > 0 Then
								Dim arSource As AttributeReference = Nothing
								Dim arDest As AttributeReference = Nothing
								' Tags are compared in upper case, so the match ignores case. The
								' loop stops as soon as both are found, so later attributes are
								' not read. If source and destination name the same tag, one
								' attribute fills both.
								For Each arID As ObjectId In br.AttributeCollection
									Dim tmpAR As AttributeReference = TryCast(actTrans.GetObject(arID, OpenMode.ForRead), AttributeReference)
									If tmpAR.Tag.ToUpper = pAttTagSource.ToUpper Then
										arSource = tmpAR
									End If
									If tmpAR.Tag.ToUpper = pAttTagDestination.ToUpper Then
										arDest = tmpAR
									End If

									If arSource IsNot Nothing AndAlso arDest IsNot Nothing Then
										Exit For
									End If
								Next
								If arSource IsNot Nothing AndAlso arDest IsNot Nothing Then
									' Both texts are read before any write, so the swap below uses
									' the destination's original value and not the copied one.
									Dim sourceValue As String = arSource.TextString
									Dim destValue As String = arDest.TextString
									' Attributes were opened ForRead. Each one is upgraded to
									' ForWrite only when needed, and the variable is replaced with
									' the writable object.
									If arDest.IsWriteEnabled = False Then
										arDest = CType(actTrans.GetObject(arDest.ObjectId, OpenMode.ForWrite), AttributeReference)
									End If
									arDest.TextString = sourceValue
									If pAttValueClearSource Then
										If arSource.IsWriteEnabled = False Then
											arSource = CType(actTrans.GetObject(arSource.ObjectId, OpenMode.ForWrite), AttributeReference)
										End If
										arSource.TextString = ""
									End If
									' Runs after the clear, so it wins when both flags are set.
									' With source "A1" and destination "B1": clear only gives
									' destination "A1" and source "". Exchange gives destination
									' "A1" and source "B1", a swap, whether or not clear is set.
									If pAttValueExchangeDestToSourceToo Then
										If arSource.IsWriteEnabled = False Then
											arSource = CType(actTrans.GetObject(arSource.ObjectId, OpenMode.ForWrite), AttributeReference)
										End If
										arSource.TextString = destValue
									End If
								Else
									If LanguageCodeShort.ToUpper.StartsWith("DE") Then
										' The handle is printed in hex so the skipped block can be
										' found in the drawing.
										AcSendMessage(vbCrLf & "Die Blockeinfügung verfügt nicht über beide angegebene Attribute (Handle: &h" & Hex(br.Handle.Value) & ").", True, False, True)
									Else
										AcSendMessage(vbCrLf & "Block-insertion does not have both Attributenames (Handle: &h" & Hex(br.Handle.Value) & ").", True, False, True)
									End If
								End If
							End If
						End If
					Next
					' A single commit for all blocks, reached only if no block threw.
					actTrans.Commit()
				End If
			Catch ex As Exception
				' The error goes to the shared message log with the exception attached, and the
				' function returns False.
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Übertragen von Attributswerten.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
				Else
					TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error transferring attribute values.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
				End If
				ret = False
			Finally
				' The transaction is disposed before the lock is released, the reverse of the
				' order they were taken.
				If actTrans IsNot Nothing Then
					actTrans.Dispose()
					actTrans = Nothing
				End If
				If actDocLock IsNot Nothing Then
					actDocLock.Dispose()
					actDocLock = Nothing
				End If
			End Try
		End If

		Return ret
	End Function

	''' <summary>
	''' The default "*" passes the empty check in executeFunction, so the filter need not be set
	''' before running.
	''' </summary>
	Private pBlkNameFilter As String = "*"
	<Browsable(True)> _
	<DefaultValue("*")> _
	<DisplayName("BlockNameFilter")> _
	<Description("Name(s) of Blockreferences this function should work with (wildchar allowed). If any BlockReference is selected which does not match to that Filter no Attribute-Visibility will be changed.")> _
	<Category("Function-Details")> _
	Public Property BlkNameFilter() As String
		Get
			Return Me.pBlkNameFilter
		End Get
		Set(ByVal Value As String)
			pBlkNameFilter = Value
		End Set
	End Property

	''' <summary>
	''' An empty default makes executeFunction cancel until a source tag is set. The tag is matched
	''' without regard to case.
	''' </summary>
	Private pAttTagSource As String = ""
	<Browsable(True)> _
	<DefaultValue("")> _
	<DisplayName("AttributeName Source")> _
	<Description("Name of the Attribute to read the value from.")> _
	<Category("Function-Details")> _
	Public Property AttTagSource() As String
		Get
			Return pAttTagSource
		End Get
		Set(ByVal Value As String)
			pAttTagSource = Value
		End Set
	End Property

	''' <summary>
	''' Also empty by default, so it must be set as well. It is matched against attribute tags in
	''' the same case-insensitive way as the source tag.
	''' </summary>
	Private pAttTagDestination As String = ""
	<Browsable(True)> _
	<DefaultValue("")> _
	<DisplayName("AttributeName Destination")> _
	<Description("Name of the Attribute to write the value to.")> _
	<Category("Function-Details")> _
	Public Property AttTagDestination() As String
		Get
			Return pAttTagDestination
		End Get
		Set(ByVal Value As String)
			pAttTagDestination = Value
		End Set
	End Property

	''' <summary>
	''' On by default, so a plain run moves the value and leaves the source empty.
	''' </summary>
	Private pAttValueClearSource As Boolean = True
	<Browsable(True)> _
	<DefaultValue(True)> _
	<DisplayName("Clear Attriute Source")> _
	<Description("True if the value of the source attribute should be cleared.")> _
	<Category("Function-Details")> _
	Public Property AttValueClearSource() As Boolean
		Get
			Return pAttValueClearSource
		End Get
		Set(ByVal Value As Boolean)
			pAttValueClearSource = Value
		End Set
	End Property

	''' <summary>
	''' Exposed through the property AttNewVisibility. When True, the destination's original text is
	''' written back into the source after the copy, overriding the clear.
	''' </summary>
	Private pAttValueExchangeDestToSourceToo As Boolean = False
	<Browsable(True)> _
	<DefaultValue(False)> _
	<DisplayName("Exchange Attriute values")> _
	<Description("True if values should be exchanged in both directions (source to dest and dest to source).")> _
	<Category("Function-Details")> _
	Public Property AttNewVisibility() As Boolean
		Get
			Return pAttValueExchangeDestToSourceToo
		End Get
		Set(ByVal Value As Boolean)
			pAttValueExchangeDestToSourceToo = Value
		End Set
	End Property


End Class

' Checks block references in the drawing for empty attribute values and marks each offending block
' with a line from the world origin to its insertion point. executeFunction first rejects blank
' filter strings. It then locks the document, opens one transaction and gets block references from
' the shared selection helper, and keeps those that pass doesBlockNameMatch. For each kept block
' it tests the attributes whose tags pass doesAttNameMatch. drawErrMarker adds the marker lines
' inside that same transaction, so they persist only when it is committed, which happens only if
' at least one failing block was found. The other members supply localized names, descriptions and
' tree icons to the CBoxBase host.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.CBox.CBoxToolsCAD

Imports TORTERIOAcConn = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn

Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design

Imports System.Drawing
Imports System.IO
Imports System.Reflection

''' <summary>
''' The two icon properties carry XmlIgnore, so XML serialization leaves them out. The constructor
''' restores them from the embedded resources.
''' </summary>
<Serializable()> Public Class AcScriptObjects_AcadAttributeValuesFilledCheck
    Inherits CBoxBase

    ''' <summary>
    ''' Field initializers have already run here, so both icon fields are Nothing and get the
    ''' embedded images. A failing resource lookup is swallowed and leaves that icon as Nothing.
    ''' </summary>
    Public Sub New()
        If (pUserDef_FunctionTreeIconImageSmall Is Nothing) Then
            Try
                pUserDef_FunctionTreeIconImageSmall = My.Resources.BlockAttValueFilled_16x16
            Catch ex As Exception
            End Try
        End If

        If (pUserDef_FunctionTreeIconImageLarge Is Nothing) Then
            Try
                pUserDef_FunctionTreeIconImageLarge = My.Resources.BlockAttValueFilled_32x32
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Overrides ReadOnly Property AcScriptItemName As String
        <System.Diagnostics.DebuggerStepThrough()> Get
            ' Language rule used throughout: a short language code starting with DE, in any case,
            ' gets German text, and every other code gets English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Prüfen ob Attributswerte befüllt sind"
            Else
                Return "Verify Attribute-Values are filled"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        <System.Diagnostics.DebuggerStepThrough()> Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf &
                "Prüfen ob Attributeswerte befüllt / nicht leer sind."
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf &
                "Verify id Attribute-Values are filled / are not empty."
            End If
        End Get
    End Property

    ''' <summary>
    ''' The group name comes from the shared constants table, indexed by the numeric language code.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        <System.Diagnostics.DebuggerStepThrough()> Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Prüfen ob Attributswerte befüllt sind"
            Else
                Return "Verify Attribute-Values are filled"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the help text line by line with CRLF; each appended empty string produces a blank
    ''' line between paragraphs.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strReturn As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            strReturn = "Diese Funktion prüft für filterbare Blöcke/Attribute, ob die Attributswerte befüllt sind."
            strReturn &= vbCrLf & ""
            strReturn &= vbCrLf & "Gefiltert kann werden nach Blockname(n) und Attributsbezeichnung(en), hier dürfen Mehrfachangaben erfolgen, durch ';' getrennt und auch WildChar (Stern und Fragezeichen) verwendet werden, z.B. Blockname(s) = 'WAND*;FENST*;TUER*' bedeutet suche alle Blöcke mit Namen WANDxxxx und FENSTxxxxx und TUERxxxx und werte diese aus."
            strReturn &= vbCrLf & ""
            strReturn &= vbCrLf & "Fehler werden in der DWG markiert (Linien von 0,0,0 zu Block) und als Anzahl in der Befehlszeile ausgegeben."
        Else
            strReturn = "This function verifies of attributes within blocks are filled."
            strReturn &= vbCrLf & ""
            strReturn &= vbCrLf & "To filter to objects you can define blockname-filters as well as attributename-filters. Within that properties multiple names can be defined by separating them by ';' ... also WildChar can be used (asterisk und questionmark), e.g.. Block-Layername(s) = 'WALL*;WIND*;DOOR*' will search for all block-insertions with names like WALLxxxx and WINDxxxxx as well as DOORxxxx."
            strReturn &= vbCrLf & ""
            strReturn &= vbCrLf & "Errors will be reported as count in the command-line as well as markers in the drawing (lines from 0,0,0 to the position of the block)."
        End If

        Return strReturn
    End Function

#Region "Properties"

    ''' <summary>
    ''' Stored exactly as entered. getBlNameUArr upper-cases it and treats ';' and ',' alike as
    ''' separators, so 'wand*;fenst*' and 'WAND*,FENST*' select the same blocks. A blank value makes
    ''' executeFunction stop before touching the drawing.
    ''' </summary>
    <Browsable(True), Category("Function-Details"), DisplayName("Blocknames")>
    <Description("List of Blocknames to check (Wildchar allowed, multiple different blocknames separated with comma ',')" & vbCrLf &
    "Liste der Blocknamen, die zu prüfen sind (WildChar zulässig, Trennung bei Mehrfachangaben durch Komma ',')")>
    Public Property BlockNames As String
        Get
            Return pBlockNames
        End Get
        Set(ByVal value As String)
            pBlockNames = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as entered and split the same way as BlockNames by getAttNameUArr. A blank value also
    ''' cancels executeFunction.
    ''' </summary>
    <Browsable(True), Category("Function-Details"), DisplayName("Attributenames")>
    <Description("List of Attributes (Names of Attributes) to check (Wildchar allowed, multiple different att-names separated with comma ',')" & vbCrLf &
    "Liste der Attributbezeichnungen, die zu prüfen sind (WildChar zulässig, Trennung bei Mehrfachangaben durch Komma ',')")>
    Public Property AttNames As String
        Get
            Return pAttNames
        End Get
        Set(ByVal value As String)
            pAttNames = value
        End Set
    End Property

    <Browsable(True), Category("Function-Details"), DisplayName("Errormarker-Layer")>
    <Description("Layername to draw the error marker (Ray), if empty the current layer is used.")>
    Public Property ErrMarkerLayerName As String
        Get
            Return pErrMarkerLayername
        End Get
        Set(ByVal value As String)
            ' Blank input is stored as an empty name, which makes drawErrMarker use the current
            ' layer. A name containing a character from DisallowedCharForNAMES only raises a
            ' message box and keeps the previous value. Any accepted name is stored trimmed.
            If (value.Trim.Length = 0) Then
                pErrMarkerLayername = value.Trim
            Else
                If (value.Trim.IndexOfAny(CBoxConstants.DisallowedCharForNAMES) >= 0) Then
                    MsgBox("Layername contains invalid characters (not allowed: '" & CBoxConstants.DisallowedCharForNAMES & "').")
                Else
                    pErrMarkerLayername = value.Trim
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fixed to True and shown read-only in the property grid; executeFunction does not read it.
    ''' </summary>
    <Browsable(True), [ReadOnly](True), Category("Function-Details"), DisplayName("ModelSpace-Only")>
    <Description("Check only objects in Modelspace (Paperspace not supported yet).")>
    Public ReadOnly Property ModelSpaceOnly As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' All three default to empty, so a new instance refuses to run until both filters are set.
    ''' </summary>
    Private pBlockNames As String = ""
    Private pAttNames As String = ""
    Private pErrMarkerLayername As String = ""

#End Region 'Properties


#Region "User Properties"

    ''' <summary>
    ''' This is the visible config-item used in the CustomisationBox.
    ''' </summary>
    ''' <value>Image to be displayed.</value>
    <Browsable(True)>
    <Category("Global"), DisplayName(vbTab & vbTab & "Function Tree-IconImage small"),
        Description("Icon for function/node in tree"), Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <System.Xml.Serialization.XmlIgnore()>
    Public Overrides Property UserDef_FunctionTreeIconImageSmall As System.Drawing.Image
        Get
            Return pUserDef_FunctionTreeIconImageSmall
        End Get
        Set(ByVal value As System.Drawing.Image)
            ' Keeps the image in this class's field, which the getter returns, and also passes it
            ' to the base property so both hold the same image.
            Dim iOld As System.Drawing.Image = pUserDef_FunctionTreeIconImageSmall
            pUserDef_FunctionTreeIconImageSmall = value

            MyBase.UserDef_FunctionTreeIconImageSmall = value
        End Set
    End Property
    Private pUserDef_FunctionTreeIconImageSmall As System.Drawing.Image = Nothing

    ''' <summary>
    ''' This is the visible config-item used in the CustomisationBox.
    ''' </summary>
    ''' <value>Image to be displayed.</value>
    <Browsable(True)>
    <Category("Global"), DisplayName(vbTab & vbTab & "Function Tree-IconImage large"),
        Description("Icon for function/node in tree (preview in popup)"), Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <System.Xml.Serialization.XmlIgnore()>
    Public Overrides Property UserDef_FunctionTreeIconImageLarge As System.Drawing.Image
        Get
            Return pUserDef_FunctionTreeIconImageLarge
        End Get
        Set(ByVal value As System.Drawing.Image)
            ' Same pattern as the small icon: local field for the getter, plus the base property.
            Dim iOld As System.Drawing.Image = pUserDef_FunctionTreeIconImageLarge
            pUserDef_FunctionTreeIconImageLarge = value

            MyBase.UserDef_FunctionTreeIconImageLarge = value
        End Set
    End Property
    Private pUserDef_FunctionTreeIconImageLarge As System.Drawing.Image = Nothing

#End Region 'Properties

    ''' <summary>
    ''' The Try body only sets the result, so this always returns True and ignores Path.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim bReturn As Boolean = False

        Try

            bReturn = True
        Catch ex As Exception
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns False when either filter is blank or an exception occurs, and True otherwise. Empty
    ''' attributes do not change the result; they are reported on the command line and as markers.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim bOk As Boolean = True

        ' The filters are checked after Trim, so a value of only spaces counts as empty.
        If pBlockNames.Trim.Length > 0 Then
            If pAttNames.Trim.Length > 0 Then
                Dim myDocLock As DocumentLock = Nothing
                Dim trA As Transaction = Nothing

                Try
                    ' The lock is needed to add marker lines to the database. Finally disposes the
                    ' transaction first and the lock last, the reverse of this order.
                    myDocLock = AcadDoc.LockDocument
                    ' Objects opened through it are used only within this Try, and the marker
                    ' lines are added through it. A plain transaction, so the owner record and the
                    ' layer table can be opened for write again for each failing block.
                    trA = AcadDoc.Database.TransactionManager.StartTransaction

                    ' Called with '*' patterns; the BlockNames filter is applied afterwards by
                    ' doesBlockNameMatch for each returned id.
                    Dim SSet As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "*", "*", True, False, "")
                    ' A missing or empty selection leads to the 'no blocks found' message. Nothing
                    ' is written and the function still returns True.
                    If Not SSet Is Nothing AndAlso SSet.GetObjectIds.Length > 0 Then
                        Dim lCountBlocks As Integer = 0
                        ' Counts blocks, not attributes: the attribute loop leaves after the first
                        ' empty value. For example, a block with three empty matching attributes
                        ' adds 1 here and gets one marker.
                        Dim lCountAttErrors As Integer = 0

                        For Each objID In SSet.GetObjectIds
                            ' Ids that are invalid or already erased are skipped without counting.
                            If objID.IsValid AndAlso (Not objID.IsErased) Then
                                Dim BlRef As BlockReference = CType(trA.GetObject(objID, OpenMode.ForRead), BlockReference)
                                ' Upper-cased so it can be compared with the upper-cased filter
                                ' entries.
                                Dim strBlName As String = BlRef.Name.ToUpper

                                ' A dynamic block reference can point to an anonymous definition,
                                ' and then BlRef.Name is that anonymous name. Using the dynamic
                                ' definition's name lets filters written against the visible block
                                ' name still match.
                                If BlRef.IsDynamicBlock Then
                                    strBlName = CType(trA.GetObject(BlRef.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name.ToUpper
                                End If

                                If doesBlockNameMatch(strBlName) Then
                                    ' Every block that passes the name filter counts as checked,
                                    ' even one without attributes, which can never produce an
                                    ' error.
                                    lCountBlocks += 1
                                    If Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then
                                        For Each AttRefID As ObjectId In BlRef.AttributeCollection
                                            If AttRefID.IsValid AndAlso (Not AttRefID.IsErased) Then
                                                Dim AttRef As AttributeReference = CType(trA.GetObject(AttRefID, OpenMode.ForRead), AttributeReference)
                                                ' For a tag that matches AttNames, a TextString that
                                                ' is empty or only whitespace counts as not filled.
                                                If doesAttNameMatch(AttRef.Tag) Then
                                                    'ok handle Att-Check
                                                    If (AttRef.TextString.Trim.Length = 0) Then
                                                        'error found
                                                        'draw err marker and count error
                                                        drawErrMarker(trA, BlRef)
                                                        lCountAttErrors += 1
                                                        'only draw one err-marker even if multiple errors exists in that one block
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Next

                        ' The checked-block count is reported every time, including 0 when no
                        ' block passed the name filter.
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOAcConn.AcSendMessage("Anzahl Blöcke geprüft: " & lCountBlocks.ToString, True, False, True)
                        Else
                            TORTERIOAcConn.AcSendMessage("Number of Blocks checked: " & lCountBlocks.ToString, True, False, True)
                        End If

                        ' The error count is printed only when there is at least one failing
                        ' block.
                        If lCountAttErrors > 0 Then
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOAcConn.AcSendMessage("Anzahl fehlerhafte Attribute: " & lCountAttErrors.ToString, True, False, True)
                            Else
                                TORTERIOAcConn.AcSendMessage("Number of Blocks with missing Att-Values: " & lCountAttErrors.ToString, True, False, True)
                            End If
                        End If

                        ' Only a commit keeps the marker lines. Without errors nothing was added,
                        ' and disposing the uncommitted transaction in Finally rolls it back.
                        If lCountAttErrors > 0 Then trA.Commit()
                    Else
                        'no selection-set
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOAcConn.AcSendMessage("Keine Blöcke zur Prüfung gefunden.", True, False, True)
                        Else
                            TORTERIOAcConn.AcSendMessage("No Blocks found to check.", True, False, True)
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception ends here. The transaction is then disposed without commit, so
                    ' markers drawn earlier in this run are discarded.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error occured.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                    bOk = False
                Finally
                    ' The transaction must end before the document lock is released.
                    If (Not trA Is Nothing) Then
                        trA.Dispose()
                        trA = Nothing
                    End If
                    If (Not myDocLock Is Nothing) Then
                        myDocLock.Dispose()
                        myDocLock = Nothing
                    End If
                End Try
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Attributsbezeichnungen definiert, Funktion abgebrochen.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("No Attribute-Names defined to check for filled Attributes, function cancelled.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                End If
                bOk = False
            End If
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Blocknamen angegeben, Funktion abgebrochen.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No Blocknames defined to check for filled Attributes, function cancelled.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            End If
            bOk = False
        End If

        Return bOk
    End Function

    ''' <summary>
    ''' Returns True at the first list entry that matches. Entries with '*' or '?' use VB's Like
    ''' operator, where '*' is any run of characters and '?' one character, and '#' and '[...]' also
    ''' act as patterns; other entries must be equal. Both sides are upper-case, so case is ignored.
    ''' Example: 'wand*;fenst*' gives WAND* and FENST*, and WAND_01 matches the first.
    ''' </summary>
    Private Function doesBlockNameMatch(BlNameU As String) As Boolean
        Dim bMatch As Boolean = False

        Dim arrU As String() = getBlNameUArr()

        For Each strNameUCheck As String In arrU
            ' Blank entries are skipped and leave bMatch False. An example is the entry after a
            ' trailing separator in 'WAND*;'.
            If strNameUCheck.Trim.Length > 0 Then
                If (strNameUCheck.Trim.Contains("*") OrElse strNameUCheck.Trim.Contains("?")) Then
                    bMatch = (BlNameU.Trim Like strNameUCheck.Trim)
                Else
                    bMatch = (BlNameU.Trim = strNameUCheck.Trim)
                End If
            End If
            If bMatch Then Exit For
        Next

        Return bMatch
    End Function

    ''' <summary>
    ''' Rebuilt from pBlockNames on every call, which is once per selected block, so a changed
    ''' BlockNames takes effect without any reset. Entries are not trimmed here; the caller trims
    ''' each one.
    ''' </summary>
    Private Function getBlNameUArr() As String()
        Dim arrU As String()
        Dim strU As String = pBlockNames.ToUpper
        strU = strU.Replace(";", ",")
        arrU = strU.Split(",")
        Return arrU
    End Function

    ''' <summary>
    ''' Same matching as doesBlockNameMatch, but against the AttNames list. The tag is passed as
    ''' read from the attribute, while the list entries are upper-cased.
    ''' </summary>
    Private Function doesAttNameMatch(AttNameU As String) As Boolean
        Dim bMatch As Boolean = False

        Dim arrU As String() = getAttNameUArr()

        For Each strNameUCheck As String In arrU
            If strNameUCheck.Trim.Length > 0 Then
                If (strNameUCheck.Trim.Contains("*") OrElse strNameUCheck.Trim.Contains("?")) Then
                    bMatch = (AttNameU.Trim Like strNameUCheck.Trim)
                Else
                    bMatch = (AttNameU.Trim = strNameUCheck.Trim)
                End If
            End If
            If bMatch Then Exit For
        Next

        Return bMatch
    End Function

    ''' <summary>
    ''' Same splitting as getBlNameUArr: ';' becomes ',' before the split, so both separators work.
    ''' </summary>
    Private Function getAttNameUArr() As String()
        Dim arrU As String()
        Dim strU As String = pAttNames.ToUpper
        strU = strU.Replace(";", ",")
        arrU = strU.Split(",")
        Return arrU
    End Function

    ''' <summary>
    ''' Draws an ordinary Line entity from the world origin to the block's insertion point. It goes
    ''' into the block table record that owns the reference (BlRef.BlockId), so it lands in the same
    ''' space as the block.
    ''' </summary>
    Private Sub drawErrMarker(ByRef TrAct As Transaction, ByRef BlRef As BlockReference)
        Dim lRay As New Autodesk.AutoCAD.DatabaseServices.Line(Autodesk.AutoCAD.Geometry.Point3d.Origin, BlRef.Position)
        If pErrMarkerLayername.Trim.Length > 0 Then
            ' With a configured name, the layer id comes from createLayer. Otherwise the marker
            ' goes on the drawing's current layer (Clayer).
            lRay.LayerId = CBoxToolsCAD.createLayer(TrAct, BlRef.Database, pErrMarkerLayername, False)
        Else
            lRay.LayerId = BlRef.Database.Clayer
        End If

        ' The owner record is opened ForWrite on every call because AppendEntity needs write
        ' access; the transaction gives back the same record each time.
        Dim btr As BlockTableRecord = CType(TrAct.GetObject(BlRef.BlockId, OpenMode.ForWrite), BlockTableRecord)
        btr.AppendEntity(lRay)
        ' Registering the new line with the transaction ties it to the commit or rollback in
        ' executeFunction.
        TrAct.AddNewlyCreatedDBObject(lRay, True)
    End Sub

End Class

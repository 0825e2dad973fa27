' Adds a plot-group command that finds block references by a configured block name and layer. For
' each one it copies a template layout from a template drawing and names the copy after one of the
' block's attribute values. It then copies the block's attribute values onto the block references
' in that layout and swaps the layout's chosen viewport for a locked viewport centred on the
' block. executeFunction holds the document lock and one transaction, and every ImportLayout call
' runs inside that transaction, which is committed only at the end. The nested VPFrozenLayerEval
' editor can fill the freeze-layer list from the VP-frozen layers of an existing viewport.
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxConstants
Imports System.ComponentModel
Imports System.Drawing.Design
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports ADODB
Imports ADOX

Imports System.IO

<Serializable>
Public Class AcScriptObjects_Layout_From_Modelblock
    Inherits TORTERIO.CBox.CBoxBase

#Region "init"
    ''' <summary>
    ''' Name of function as displayed in list. May be localized.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Any short language code that starts with "DE", in any letter case, gets the German
            ' text and every other code gets English. The same check is used throughout the class.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Layouts aus Blöcken erstellen"
            Else
                Return "Create Layouts From Blocks"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Description of function as displayed in list. May be localized.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The group name comes first, followed by a line break and then the localized
                ' title.
                Return AcScriptItemGroupName & ": " & vbCrLf & _
                    "Layouts aus Blöcken erstellen"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & _
                    "Create Layouts from Blocks"
            End If
        End Get
    End Property
    ''' <summary>
    ''' If the module should only be visible in a specific group, define it here e.g.:
    ''' Dim AcScriptItemGroupName As String = "Blocktools"
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group name is looked up by the numeric language code, not by the short code
            ' tested elsewhere.
            Return CBoxGroupName_PLOT(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property
    ''' <summary>
    ''' If the function is usable. It can be disabled as default in case it is not yet released as final.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Layouts aus Blöcken erstellen"
            Else
                Return "Create Layouts From Blocks"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The long description is a single localized sentence followed by a newline.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim pRet As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            pRet = "Diese Funktion erstellt pro Block ein Layout."
            pRet &= vbNewLine
        Else
            pRet = "This function creates a Layout for each Block"
            pRet &= vbNewLine
        End If
        Return pRet
    End Function


    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "*"
        End Get
    End Property


    ''' <summary>Introduction date of this function.</summary>
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-11-28"
        End Get
    End Property

    ''' <summary>Last update date of this function.</summary>
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2019-11-28"
        End Get
    End Property

    ''' <summary>Registered application group name of this function.</summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    ''' <summary>The registered ID of the related ApplicationGroup.</summary>
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"


    ''' <summary>
    ''' The Try block only sets the flag, so this always returns True.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim pRetVal As Boolean = False
        Try

            pRetVal = True
        Catch ex As Exception

        End Try

        Return pRetVal
    End Function

#End Region

    ''' <summary>
    ''' Returns False if the module is not activated or if any step throws, and True otherwise.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean

        Dim pRetVal As Boolean = True


        ' Every other step depends on this activation check. When it fails, the registered app
        ' name and the assembly name are reported and nothing is changed.
        If IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then
            Dim tr As Transaction = Nothing
            Dim AcDocLock As DocumentLock = Nothing
            Try

                ' The lock is taken before the transaction starts. The Finally block disposes the
                ' transaction first and then the lock.
                AcDocLock = AcadDoc.LockDocument
                tr = AcadDoc.Database.TransactionManager.StartTransaction()
                ' The selection is filtered by the configured block name and layer, and an empty
                ' or Nothing result skips straight to the commit.
                Dim ss As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, pBlockName, pLayer, True, False)
                If Not ss Is Nothing Then
                    If ss.GetObjectIds.Length > 0 Then

                        Dim pDBObjectCollection As DBObjectCollection = TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, tr)
                        ' Each collected object is cast to BlockReference. If an object of another
                        ' type is found, an exception reaches the Catch and the uncommitted
                        ' transaction is discarded when it is disposed.
                        For Each bRef As BlockReference In pDBObjectCollection
                            ' The new layout name is read from the attribute whose tag is
                            ' NewLayoutName_Attribute, which defaults to "Layoutname".
                            Dim NewLayoutName As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(tr, bRef.AttributeCollection, pNewLayoutName_Attribute)
                            Me.ImportLayout(AcadDoc, tr, pTemplate_DwgName, pTemplate_LayoutName, NewLayoutName, bRef)
                        Next

                    End If
                End If

                ' Nothing sets pRetVal to False before this point, so reaching this line commits
                ' all layouts built in the loop. An exception skips the commit.
                If pRetVal Then
                    tr.Commit()
                End If
                ' Regen redraws the drawing after the commit so the new viewports show their
                ' updated views.
                AcadDoc.Editor.Regen()
            Catch ex As Exception


                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler bei Erstellung des Layouts.", ex)
                Else
                    MessageAdd2("Error creating Layouts.", ex)
                End If
                pRetVal = False
            Finally

                If Not tr Is Nothing Then
                    tr.Dispose()
                    tr = Nothing
                End If
                If Not AcDocLock Is Nothing Then
                    AcDocLock.Dispose()
                End If
            End Try
        Else
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            Else
                MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            End If

            pRetVal = False
        End If
        Return pRetVal

    End Function

    ''' <summary>
    ''' Kopiert ein Layout aus einer Vorlagedatei in die in <paramref name="doc"/> geöffnete Zeichnung
    ''' und richtet das Ansichtsfenster am Modellblock <paramref name="Modelblock"/> aus.
    ''' </summary>
    ''' <param name="TemplateDWG">Pfad/Name der Datei, aus der das Layout kopiert werden soll</param>
    ''' <param name="TemplateLayoutName">Name des Templatelayouts</param>
    ''' <param name="NewLayoutName">Name des neuen Layouts</param>
    Private Sub ImportLayout(ByVal doc As Document, ByVal ta As Transaction, ByVal TemplateDWG As String, ByVal TemplateLayoutName As String, ByVal NewLayoutName As String, ByVal Modelblock As BlockReference)

        Dim pLPADialog As Boolean = True ' Flag that your copy process produces a dialog (true) (due to the Bug of the LoadArch() -Statement)

        ' The cleaned name is used both to create the layout and to look it up. For example, " A,B
        ' " becomes "A_B".
        NewLayoutName = NewLayoutName.Replace(",", "_").Trim
        ' The layout is created from the template through the document itself, and the lookup
        ' below expects it to exist under the cleaned name.
        Dim pRes As Boolean = TORTERIOAcadConn.TORTERIOAcLayout.createLayoutFromTemplate(doc, TemplateDWG, TemplateLayoutName, NewLayoutName, True, , pLPADialog, , pCopyfrozenLayersforOtherXRefs)
        Dim pNewLayout As Layout = TORTERIOAcadConn.TORTERIOAcLayout.getLayout(ta, doc.Database, NewLayoutName, OpenMode.ForWrite)

        ' The layout's block table record holds its paper-space entities, and it is opened for
        ' write so a new viewport can be appended to it.
        Dim pBtrLayout As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(ta, pNewLayout.BlockTableRecordId, OpenMode.ForWrite)
        If pBtrLayout Is Nothing Then
            MessageAdd("Fehler beim erstellen des Layouts:" & NewLayoutName, "ImportLayout")
        Else
            Dim ObjsToErase As ObjectIdCollection = Nothing
            Dim vPort As Viewport = Nothing
            ' Each paper-space entity is examined. Unlocked viewports overwrite vPort, so the last
            ' one found is the one replaced, and locked viewports are ignored. Every block
            ' reference in the layout receives the model block's attributes.
            For Each oid As ObjectId In pBtrLayout
                Dim Ent As Entity = ta.GetObject(oid, OpenMode.ForWrite)
                If TypeOf (Ent) Is Viewport Then
                    Dim v As Viewport = Ent
                    If Not v.Locked Then
                        vPort = v
                    End If

                ElseIf TypeOf (Ent) Is BlockReference Then


                    Dim bR As BlockReference = Ent
                    ' Each attribute of the model block is written, by tag, onto the layout block
                    ' reference, so template title blocks pick up the values from the selected
                    ' block.
                    For Each attId As ObjectId In Modelblock.AttributeCollection
                        Dim attRef As AttributeReference = ta.GetObject(attId, OpenMode.ForRead)
                        TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(ta, bR.AttributeCollection, attRef.Tag, attRef.TextString)
                    Next
                End If
            Next
            'Wenn ein Ansichtsfenster gefunden wurde, könntne hieran die Blockreferenz zentriert werden.
            If Not vPort Is Nothing Then

                ' The old viewport is moved to the block position in plan view. After this its
                ' frame properties are copied and the viewport itself is erased.
                vPort.ViewCenter = New Point2d(Modelblock.Position.X, Modelblock.Position.Y)
                vPort.ViewDirection = New Vector3d(0, 0, 1)

                ' A new viewport is built rather than editing the old one, so the twist and the
                ' lock can be set together before it is appended.
                Dim mVpWithCorrectOrientation As New Viewport
                ' The view centre is computed by mmath.RotateVector from the origin, the block
                ' position and the negated block rotation, which is the same angle used as
                ' TwistAngle below.
                mVpWithCorrectOrientation.ViewCenter = mmath.RotateVector(New Point2d(0, 0), New Point2d(Modelblock.Position.X, Modelblock.Position.Y), -1 * Modelblock.Rotation)
                ' Copying the centre point, width, height and view height gives the new viewport
                ' the same paper-space frame and the same scale as the old one.
                mVpWithCorrectOrientation.CenterPoint = vPort.CenterPoint
                mVpWithCorrectOrientation.Width = vPort.Width
                mVpWithCorrectOrientation.Height = vPort.Height
                mVpWithCorrectOrientation.ViewHeight = vPort.ViewHeight

                CType(mVpWithCorrectOrientation, Entity).Visible = True
                ' The new viewport is locked and placed on the old viewport's layer.
                mVpWithCorrectOrientation.Locked = True
                mVpWithCorrectOrientation.LayerId = vPort.LayerId
                ' The twist is the block rotation negated, in radians. For example, a block
                ' rotated 0.5 gives a twist of -0.5.
                mVpWithCorrectOrientation.TwistAngle = -1 * Modelblock.Rotation
                ' The layers frozen in the old viewport are carried over before any configured
                ' layers are added.
                mVpWithCorrectOrientation.FreezeLayersInViewport(vPort.GetFrozenLayers.GetEnumerator)
                ' Commas and semicolons both separate entries. For example, "DIM*,Text;Hatch"
                ' becomes "DIM*", "Text" and "Hatch".
                If pfreezeLayersinVP <> String.Empty Then
                    Dim lsLayers() As String = pfreezeLayersinVP.Replace(",", ";").Split(";".ToCharArray)
                    'VP Frozen
                    Dim pVPFrozen As ObjectIdCollection = mVpWithCorrectOrientation.GetFrozenLayers
                    Dim pLayerTable As LayerTable = CType(ta.GetObject(doc.Database.LayerTableId, OpenMode.ForRead), LayerTable)
                    ' Every layer is compared in lower case with the VB Like operator, so the
                    ' wildcards *, ?, # and [...] work. For example, "dim*" matches "DIM_TEXT".
                    For Each pLayerID As ObjectId In pLayerTable
                        Dim pLayer As LayerTableRecord = ta.GetObject(pLayerID, OpenMode.ForRead)
                        For Each pLayerPattern As String In lsLayers

                            If pLayer.Name.ToLower Like pLayerPattern.ToLower Then

                                pVPFrozen.Add(pLayerID)
                            End If
                        Next
                    Next

                    ' Each entry is also checked as an exact layer name through LayerTable.Has.
                    For Each pLayerName As String In lsLayers
                        If pLayerTable.Has(pLayerName) Then

                            Dim pLayerID As ObjectId = pLayerTable(pLayerName)
                            pVPFrozen.Add(pLayerID)
                        End If
                    Next

                    ' The final set is the layers carried over from the old viewport plus every
                    ' layer matched by the configured list.
                    mVpWithCorrectOrientation.FreezeLayersInViewport(pVPFrozen.GetEnumerator)
                End If
                ' The viewport must be appended to the layout and registered with the transaction
                ' before the old viewport is erased, so that only the new one remains.
                pBtrLayout.AppendEntity(mVpWithCorrectOrientation)
                ta.AddNewlyCreatedDBObject(mVpWithCorrectOrientation, True)
                vPort.Erase()
            End If
        End If

    End Sub


#Region "Properties"

    ''' <summary>
    ''' This is the block name passed to the selection helper in executeFunction.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <DisplayName("Blockname")> _
    <Description("Name of the block" & vbCrLf & _
                 "Blockname des zu suchenden Blocks.")> _
    <Category("Function-Details")> _
    Public Property BlockName As String
        Get
            Return pBlockName
        End Get
        Set(value As String)
            pBlockName = value
        End Set
    End Property
    Private pBlockName As String = ""

    <System.ComponentModel.Browsable(True)> _
    <DisplayName("Layername")> _
    <Description("Layer of the block. " & vbCrLf & _
                 "Layer des zu suchenden Blocks.")> _
    <Category("Function-Details")> _
    <Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property DestBlkLayer() As String
        Get
            Return pLayer
        End Get
        Set(ByVal value As String)
            ' An empty value clears the layer filter. A name containing disallowed characters
            ' shows a message and keeps the previous value. Any other value is stored trimmed.
            If String.IsNullOrEmpty(value) Then
                pLayer = ""
            ElseIf value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Layername enthält ungültige Zeichen (unzulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                Else
                    MsgBox("Layername contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                End If
            Else
                pLayer = value.Trim
            End If


        End Set
    End Property
    Private pLayer As String = ""

    <System.ComponentModel.Browsable(True)> _
    <DisplayName("Template DWG")> _
    <Description("Path to the template DWG" & vbCrLf & _
                 "Pfad zur Vorlagezeichnung.")> _
    <Category("Function-Details")> _
    Public Property Template_DwgName As String
        Get
            Return pTemplate_DwgName
        End Get
        Set(value As String)
            pTemplate_DwgName = value
        End Set
    End Property
    Private pTemplate_DwgName As String = ""

    <System.ComponentModel.Browsable(True)> _
    <DisplayName("Template Layout")> _
    <Description("Template Layoutname" & vbCrLf & _
                 "Name des Vorlagelayouts.")> _
    <Category("Function-Details")> _
    Public Property Template_LayoutName As String
        Get
            Return pTemplate_LayoutName
        End Get
        Set(value As String)
            pTemplate_LayoutName = value
        End Set
    End Property
    Private pTemplate_LayoutName As String = ""

    <System.ComponentModel.Browsable(True)> _
    <DisplayName("Layoutname Attribute")> _
    <Description("attibute containing the new Layoutname" & vbCrLf & _
                 "Attribut, das den neuen Layoutnamen enthält.")> _
    <Category("Function-Details")> _
    Public Property NewLayoutName_Attribute As String
        Get
            Return pNewLayoutName_Attribute
        End Get
        Set(value As String)
            pNewLayoutName_Attribute = value
        End Set
    End Property
    ''' <summary>
    ''' The default attribute tag is "Layoutname".
    ''' </summary>
    Private pNewLayoutName_Attribute As String = "Layoutname"

    ''' <summary>
    ''' The list is stored as a single string separated by semicolons or commas, and
    ''' VPFrozenLayerEval converts it to one name per line for editing and back again.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <DisplayName("Freeze Layers in VP")> _
    <Description("Layers to be frozen in VP" & vbCrLf & _
                 "Layer die im AP gefroren werden sollen.")> _
    <Category("Function-Details")> _
    <Editor(GetType(VPFrozenLayerEval), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property FreezeLayersinVP As String
        Get
            Return pfreezeLayersinVP
        End Get
        Set(value As String)
            pfreezeLayersinVP = value
        End Set
    End Property
    Private pfreezeLayersinVP As String = ""


    ''' <summary>
    ''' This flag is passed unchanged to createLayoutFromTemplate when each layout is created.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <DisplayName("Freeze Layers for all XRefs")> _
    <Description("Frozen Layers from one XRef are copied to other XRefs" & vbCrLf & _
                 "Layer die bei einem XRef gefroren sind werden bei allen XRefs gefroren.")> _
    <Category("Function-Details")> _
    Public Property CopyfrozenLayersforOtherXRefs As Boolean
        Get
            Return pCopyfrozenLayersforOtherXRefs
        End Get
        Set(value As Boolean)
            pCopyfrozenLayersforOtherXRefs = value
        End Set
    End Property
    Private pCopyfrozenLayersforOtherXRefs As Boolean = False

#End Region
#Region "frozen VP layers"
    ''' <summary>
    ''' The editor opens modally. One F_TextEditor form is kept and reused across edits, and it is
    ''' rebuilt with its extra button only when it does not exist yet or has been disposed.
    ''' </summary>
    Public Class VPFrozenLayerEval
        Inherits UITypeEditor
        Private pTextEditForm As F_TextEditor = Nothing
        Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function
        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            Dim pRet As Object = Nothing

            Dim btn As Windows.Forms.Button = Nothing
            Try
                If pTextEditForm Is Nothing OrElse pTextEditForm.IsDisposed Then
                    pTextEditForm = New F_TextEditor
                    btn = New Windows.Forms.Button()
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        btn.Text = "Ansichtsfenster wählen"
                    Else
                        btn.Text = "Select Viewport"
                    End If
                    btn.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
                    Dim pOK = pTextEditForm.Controls("cmdOK")
                    ' The button is placed at the left edge, level with the OK button and matching
                    ' its height and font.
                    btn.Location = New System.Drawing.Point(2, pOK.Location.Y)
                    btn.Size = New System.Drawing.Size(180, pOK.Height)
                    btn.Font = pOK.Font
                    btn.FlatStyle = FlatStyle.Flat
                    pTextEditForm.Controls.Add(btn)
                End If

            Catch ex As Exception
            Finally
                ' The handler is attached only when a button was created during this call, so a
                ' reused form does not get a second handler.
                If Not btn Is Nothing Then
                    AddHandler btn.Click, AddressOf SelButtonClicked
                End If

            End Try

            If Not pTextEditForm Is Nothing Then
                ' The stored list is turned into one name per line. For example, "A,B;C" becomes
                ' three lines: A, B and C.
                Dim pText As String = value.ToString.Replace(",", ";").Replace(";", vbCrLf)
                pTextEditForm.TextContent = pText
                Dim pR As DialogResult = pTextEditForm.ShowDialog
                If pR = Windows.Forms.DialogResult.OK Then
                    ' To convert back, line feeds are removed and carriage returns become ";", so
                    ' two lines A and B give "A;B", and a trailing newline leaves a trailing ";".
                    pRet = pTextEditForm.TextContent.Replace(vbLf, "").Replace(vbCr, ";")
                Else
                    ' On cancel the base UITypeEditor returns the original value unchanged.
                    pRet = MyBase.EditValue(context, provider, value)
                End If
            Else
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Fehler beim Öffnen des Texteditors (Neustart scheint erforderlich)")
                Else
                    MsgBox("Error opening text-editor (restart seems to be necessary)")
                End If
                pRet = MyBase.EditValue(context, provider, value)
            End If
            Return pRet
        End Function

        ''' <summary>
        ''' Prompts the user for a viewport and replaces the editor text with the names of that
        ''' viewport's VP-frozen layers. The names are sorted and made unique by the SortedList and
        ''' written one per line.
        ''' </summary>
        Friend Sub SelButtonClicked(sender As Object, e As EventArgs)
            Dim AcadDoc As Document = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            Dim ta As Transaction = Nothing
            Try
                ' The transaction is only used for reading and is never committed. It is disposed
                ' in Finally.
                ta = AcadDoc.Database.TransactionManager.StartTransaction

                Dim pmsg As String = ""
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    pmsg = "Ansichtsfenster wählen, aus welchen VP-Frieren Layer gewählt werden sollen: "

                Else
                    pmsg = "Select Viewport to evaluate VP-Frozen layers: "
                End If
                ' The selection is restricted to objects of type AcDbViewport. If the user picks
                ' nothing, the editor text is left as it was.
                Dim pvPort As DBObject = TORTERIOAcadConn.TORTERIOAcTools.selectSingle_byGeomName(ta, AcadDoc, pmsg, {"AcDbViewport"}, OpenMode.ForRead, True)
                If Not pvPort Is Nothing Then
                    Dim pFrozenLayers As SortedList(Of String, String) = New SortedList(Of String, String)
                    Dim pOIdCol As ObjectIdCollection = CType(pvPort, Viewport).GetFrozenLayers
                    If Not pOIdCol Is Nothing AndAlso pOIdCol.Count > 0 Then
                        For Each oid As ObjectId In pOIdCol
                            ' Invalid or erased layer ids are skipped, so layers deleted since
                            ' they were frozen do not appear.
                            If oid.IsValid AndAlso Not oid.IsErased Then
                                Dim pLayer As LayerTableRecord = ta.GetObject(oid, OpenMode.ForRead)
                                ' The layer name is used as both key and value, so duplicates
                                ' collapse and the values come out in sorted order.
                                If Not pFrozenLayers.ContainsKey(pLayer.Name) Then
                                    pFrozenLayers.Add(pLayer.Name, pLayer.Name)
                                End If
                            End If
                        Next
                        'Add to EditBox
                        Dim strArray(pFrozenLayers.Count - 1) As String
                        pFrozenLayers.Values.CopyTo(strArray, 0)
                        pTextEditForm.TextContent = Join(strArray, vbCrLf)
                    Else
                        ' A viewport with no VP-frozen layers clears the text box.
                        pTextEditForm.TextContent = ""
                    End If
                End If
            Catch ex As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Fehler bei Auswahl Layer von Ansichtsfenster mit VP-Gefroren")
                Else
                    MsgBox("Error evaluating layers from Viewport with VP-Frozen")
                End If
            Finally
                If Not ta Is Nothing Then
                    ta.Dispose()
                    ta = Nothing
                End If

            End Try
        End Sub
    End Class

#End Region
End Class

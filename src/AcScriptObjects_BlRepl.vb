' Replaces every block reference that matches a block name filter and a layer filter with an
' insertion of another block definition. All of this happens inside one AutoCAD transaction, and
' the new reference takes over the old one's placement, layer, normal, scale and attribute values.
' Public properties edited in a property grid fill the private fields, and executeFunction reads
' those fields when the item runs. executeFunction checks the three required filters, locks the
' document, opens a transaction and collects the old references for write, then resolves the new
' definition. For each reference it then inserts a new one, adjusts it and optionally erases the
' old one. The other overrides supply the localized names, descriptions, group and icons, choosing
' German whenever the language code starts with DE.
Imports TORTERIO.TORTERIOTools
Imports TORTERIOAcConn = TORTERIO.TORTERIOAcadConn
Imports Geom = Autodesk.AutoCAD.Geometry

''' <summary>
''' Serializable so the configured filter values can be stored with the item; the two icon
''' properties carry XmlIgnore, so the images stay out of XML serialization.
''' </summary>
<Serializable()> _
Public Class AcScriptObjects_BlRepl
    Inherits CBoxBase

    ''' <summary>
    ''' Name filter for the references to replace; per the help text it may list several names
    ''' separated by ';' and use wildcards, and it is passed unchanged to the selection helper. An
    ''' empty value stops executeFunction before the drawing is touched.
    ''' </summary>
    Private pOldBlockName As String = ""
    ''' <summary>
    ''' Layer filter applied together with the name filter; it is also required, and an empty value
    ''' aborts executeFunction with a message.
    ''' </summary>
    Private pOldLayerName As String = ""
    ''' <summary>
    ''' Name of the replacement definition; it is checked with findBlockByName and then resolved to
    ''' a definition ID with getBlockDefByBlockName. Required.
    ''' </summary>
    Private pNewBlockName As String = ""
    ''' <summary>
    ''' Mapping of old to new attribute tags in the form OLD|NEW;OLD|NEW. When empty, every
    ''' attribute of the old reference is copied to the tag of the same name on the new reference.
    ''' </summary>
    Private pAttributesToTransfer As String = ""
    ''' <summary>
    ''' Target layer for the new references, created through createLayer when set. Empty keeps each
    ''' new reference on the layer of the reference it replaces.
    ''' </summary>
    Private pNewLayer As String = ""
    ''' <summary>
    ''' When True (the default), each replaced reference is erased once its substitute is complete.
    ''' </summary>
    Private pDeleteOld As Boolean = True
    ''' <summary>
    ''' 0 means the old reference's scale factors are copied; any positive value is applied through
    ''' BlockRefScale. The setter rejects negative values, so this field never receives one through
    ''' the property.
    ''' </summary>
    Private pBlkScale As Double = 0
    ''' <summary>
    ''' When True, attribute text on the new reference is blanked before values are transferred, so
    ''' tags that receive nothing end up empty instead of keeping their definition defaults.
    ''' </summary>
    Private pAttDefaultValueDelete As Boolean = False
    ''' <summary>
    ''' Tag of an attribute on the old reference whose text position becomes the new insertion
    ''' point; if it is empty or not found, the old insertion point is kept.
    ''' </summary>
    Private pAttributeForBlockPosition As String = ""
    ''' <summary>
    ''' Passed to the selection helper to limit where old references are searched; defaults to True.
    ''' </summary>
    Private pSearchModelSpaceOnly As Boolean = True
    ''' <summary>
    ''' Tag the old reference must carry to be replaced; references without it are left untouched
    ''' and not counted. Empty disables the check.
    ''' </summary>
    Private pMustHaveAttribute As String = ""
    ''' <summary>
    ''' Backing images for the overridden icon properties, filled from resources in the constructor.
    ''' </summary>
    Private pUserDef_FunctionTreeIconImageSmall As System.Drawing.Image = Nothing
    Private pUserDef_FunctionTreeIconImageLarge As System.Drawing.Image = Nothing

    ''' <summary>
    ''' Loads both icons from the resources. A failed load is swallowed and leaves the image
    ''' Nothing, so a missing resource never makes construction fail.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'even if the AcScriptItems are not intended to show an icon in function tree, but the
        'file does not load for current situation, so let us load anyway...

        If IsNothing(pUserDef_FunctionTreeIconImageSmall) Then
            'fallback already defined?
            Try
                pUserDef_FunctionTreeIconImageSmall = My.Resources.BlockInsReplace_16x16
            Catch ex As Exception

            End Try
        End If
        If IsNothing(pUserDef_FunctionTreeIconImageLarge) Then
            Try
                pUserDef_FunctionTreeIconImageLarge = My.Resources.BlockInsReplace_32x32
            Catch ex As Exception

            End Try
        End If

    End Sub


    ''' <summary>
    ''' Shown in the property grid with an image editor but excluded from XML serialization. The
    ''' getter reads the local field, while the setter writes both the field and the base property,
    ''' so the base class sees the same image.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
    Xml.Serialization.XmlIgnore(),
    ComponentModel.DisplayName("" & vbTab & vbTab & "Function Tree-IconImage small"),
    System.ComponentModel.Description("Icon for function/node in tree")>
    <ComponentModel.Category("Global"),
    System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageSmall() As System.Drawing.Image
        Get
            Return pUserDef_FunctionTreeIconImageSmall
        End Get
        Set(value As System.Drawing.Image)
            pUserDef_FunctionTreeIconImageSmall = value
            MyBase.UserDef_FunctionTreeIconImageSmall = value
        End Set
    End Property

    ''' <summary>
    ''' Same mirroring as the small icon: it reads the local field and writes the field and the base
    ''' property together.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
    Xml.Serialization.XmlIgnore(),
    ComponentModel.DisplayName("" & vbTab & vbTab & "Function Tree-IconImage large"),
    System.ComponentModel.Description("Icon for function/node in tree (preview in popup)")>
    <ComponentModel.Category("Global"),
    System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageLarge() As System.Drawing.Image
        Get
            Return pUserDef_FunctionTreeIconImageLarge
        End Get
        Set(value As System.Drawing.Image)
            pUserDef_FunctionTreeIconImageLarge = value
            MyBase.UserDef_FunctionTreeIconImageLarge = value
        End Set
    End Property

    ''' <summary>
    ''' Language is chosen by a case-insensitive test for a DE prefix on the short language code;
    ''' any other code, including an empty one, yields the English name.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Blöcke ersetzen"
            Else
                Return "Replace Blocks"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Puts the localized group name and a line break in front of the description text, using the
    ''' same DE test as the name.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine &
                       "Ersetzen aller Blockeinfügungen (definiert durch Blockname und Layer) durch andere Blockdefinition; inkl der Option anzugeben, welcher Attributswert des alten Blocks in welches Attribut des neuen Blocks übertragen werden soll."
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine &
                 "Replace all block-insertions (given by blockname and layer) by another block-definition; including the option to define which attribute-value from the old block should be transferred to which attribute in the new block."
            End If
        End Get
    End Property

    ''' <summary>
    ''' The group name comes from a table indexed by the integer language code rather than from the
    ''' DE prefix test.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCK(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns the same strings as AcScriptItemName under the same language test.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Blöcke ersetzen"
            Else
                Return "Replace Blocks"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the long help text by appending paragraphs to sRet, separated by vbNewLine. The
    ''' German and English texts are written separately and do not match word for word.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim sRet As String

        sRet = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            sRet = "Diese Funktion Blockeinfügungen gegen andere ersetzt werden, dabei können die neuen Blöcke auf anderen Layern liegen, auch die Definition, wie Attributswerte übernommen werden sollen, ist möglich."
            sRet &= vbNewLine
            sRet &= vbNewLine & "Diese Filter können einfache Namen sein, bei Mehrfachangaben sollten diese durch ';' getrennt sein (bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden."
            sRet &= vbNewLine
            sRet &= vbNewLine & "Wenn ein neuer Layer eingestellt ist, der noch nicht existiert, wird diese automatisch angelegt. Gibt es einen Layer mit diesem Namen in der CBox-Vorlage, dann wird der Layer mit genau diesen Eigenschaften erstellt."
            sRet &= vbNewLine & "Der neue Block muss existieren, entweder in der aktuellen DWG, oder in der DWG lt. CBox-Template Einstellung, oder als DWG-Datei im Suchpfad von CBox oder im Suchpfad der CAD-Applikation."
            sRet &= vbNewLine
            sRet &= vbNewLine & "Um zu definieren, wie die Attributswerte vom alten Block in den neuen zu übertragen sind, kann man im Feld 'Attributes to replace' einstellen, wie diese Übertragung stattfindet:"
            sRet &= vbNewLine & "Das Feld wird wie folgt befüllt: 'AttNameALT1|AttNameNEU1;AttNameALT2|AttNameNEW2;...' ==> damit ist festlegt, welcher Attributswert aus der alten Blockeinfügung in welchen Attribtswert des neuen Blocks übertragen wird."
        Else
            sRet = "This function replaces block insertions, new blocks can be placed on different layers and you can control how the attributes are transferred from the old block to the new one."
            sRet &= vbNewLine
            sRet &= vbNewLine & "This filter can have single names as well as multiple names separated by ';' and can also contain wild-char ';' and '?'."
            sRet &= vbNewLine
            sRet &= vbNewLine & "If the 'Layer NEW' does not exist, it will be created automatically. If a layer with that name already exists in the CBox-template, the layer will be created with that settings"
            sRet &= vbNewLine & "The new block-definition has to exist, either within the current drawing, or within drawing according to the CBox-template setting, or as a dwg-file within the CBox-path or within the CAD-Application support path."
            sRet &= vbNewLine
            sRet &= vbNewLine & "To specify which attributs should be transferred you'll need to enter the attribute names in that syntax: AttNameOLD1|AttNameNEW1;AttNameOLD2|AttNameNEW2;..."
        End If

        Return sRet
    End Function

    Public Overrides ReadOnly Property isOutdated As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2020-03-04"
        End Get
    End Property

    ''' <summary>
    ''' Does no setup; bRet is set to True inside the Try and returned.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim bRet As Boolean = False

        Try

            bRet = True

        Catch ex As Exception

        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Returns False when a required filter is empty or an exception occurs. It returns True
    ''' otherwise, including when nothing matches or the new block cannot be found; those cases only
    ''' produce messages. Drawing changes persist only through the single Commit, because disposing
    ''' the uncommitted transaction in Finally discards everything done so far.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim bRet As Boolean = True

        Dim dlock As Autodesk.AutoCAD.ApplicationServices.DocumentLock
        Dim acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction

        ' Both start as Nothing so Finally can tell whether they were acquired before a failure.
        dlock = Nothing
        acTrans = Nothing

        'do some inputcheck
        If bRet Then
            ' The three required fields are checked in order. Once one fails, bRet stays False and
            ' the later checks are skipped, so only the first missing value is reported.
            If String.IsNullOrEmpty(pOldBlockName) Then
                bRet = False
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Kein (gültiger) Blocknamenfilter definiert")
                Else
                    TORTERIOMessaging.MessageAdd2("No (valid) filter for 'Blockname OLD' defined")
                End If
            End If
        End If
        If bRet Then
            If String.IsNullOrEmpty(pOldLayerName) Then
                bRet = False
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Kein (gültiger) Layernamenfilter definiert")
                Else
                    TORTERIOMessaging.MessageAdd2("No (valid) layername-filter defined")
                End If
            End If
        End If
        If bRet Then
            If String.IsNullOrEmpty(pNewBlockName) Then
                bRet = False
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Kein (gültiger) neue Blockname definiert")
                Else
                    TORTERIOMessaging.MessageAdd2("No (valid) 'Blockname NEW' defined")
                End If
            End If
        End If

        If bRet Then
            'execute function
            Try

                ' Persists the application settings before the drawing is touched.
                My.Settings.Save()
                ' The document lock is taken before the transaction starts. Finally releases them
                ' in reverse order: transaction first, then lock.
                dlock = AcadDoc.LockDocument
                acTrans = AcadDoc.Database.TransactionManager.StartTransaction

                Dim oLayerId As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
                ' createLayer runs once per execution, not once per reference. With pNewLayer
                ' empty, oLayerId stays Null, and the IsValid test further down then keeps the old
                ' layer.
                If Not String.IsNullOrEmpty(pNewLayer) Then
                    oLayerId = CBoxToolsCAD.createLayer(acTrans, AcadDoc.Database, pNewLayer, True)
                End If

                ' The selection helper applies the name filter, the layer filter and the
                ' model-space restriction together and returns object IDs, or Nothing.
                Dim blkColl As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = TORTERIOAcConn.TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, acTrans, pOldBlockName, pOldLayerName, pSearchModelSpaceOnly)
                Dim dbObjColl As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection
                dbObjColl = Nothing

                If Not blkColl Is Nothing AndAlso blkColl.Count > 0 Then
                    ' All found references are opened ForWrite inside acTrans, so the erase below
                    ' normally needs no upgrade.
                    dbObjColl = TORTERIOAcConn.TORTERIOAcTools.DBObjectIDCollection_to_DBObjectCollection(blkColl, acTrans, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                Else
                    ' When the first call returns nothing, the same search is made again, and any
                    ' IDs it finds are opened ForWrite one at a time into a new collection.
                    blkColl = TORTERIOAcConn.TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, acTrans, pOldBlockName, pOldLayerName, pSearchModelSpaceOnly)
                    If Not blkColl Is Nothing AndAlso blkColl.Count > 0 Then
                        dbObjColl = New Autodesk.AutoCAD.DatabaseServices.DBObjectCollection
                        Dim blkRefID As Autodesk.AutoCAD.DatabaseServices.ObjectId
                        For Each blkRefID In blkColl
                            dbObjColl.Add(acTrans.GetObject(blkRefID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite))
                        Next
                    End If
                End If

                'list of items to execute
                Dim iCount As Integer = 0
                ' Everything below runs only when at least one reference was collected. Otherwise
                ' only the no-match message is sent, and the transaction is disposed without
                ' Commit.
                If Not dbObjColl Is Nothing AndAlso dbObjColl.Count > 0 Then

                    ' Split once before the loop; an empty mapping yields a single empty entry,
                    ' but the array is only read when the mapping is non-empty.
                    Dim sAttributes As String() = pAttributesToTransfer.Split(";".ToCharArray)
                    ' An empty result skips every replacement and produces the error message, and
                    ' the count message below then reports 0.
                    Dim sAcBlockName As String = (CBoxToolsCAD.findBlockByName(pNewBlockName))
                    If String.IsNullOrEmpty(sAcBlockName) Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Fehler beim Ersetzen von Blöcken, Block mit dem angegebenen Namen '" & pNewBlockName & " nicht gefunden', Funktion abgebrochen!")
                        Else
                            TORTERIOMessaging.MessageAdd2("Error replacing block, new blockname not found '" & pNewBlockName & "', function cancelled!")
                        End If
                    Else
                        ' getBlockDefByBlockName returns the definition's ObjectId for this
                        ' database; an invalid or erased ID leads to the import error message and
                        ' replaces nothing.
                        Dim objId As Autodesk.AutoCAD.DatabaseServices.ObjectId = CBoxToolsCAD.getBlockDefByBlockName(pNewBlockName, True, True, AcadDoc.Database, acTrans)

                        If objId.IsValid AndAlso objId.IsErased = False Then
                            Dim blref As Autodesk.AutoCAD.DatabaseServices.BlockReference
                            Dim blobj As Autodesk.AutoCAD.DatabaseServices.DBObject

                            ' Each collected object is assigned to blref as a BlockReference; an
                            ' object of any other type would make that conversion throw, and the
                            ' Catch would report it.
                            For Each blobj In dbObjColl
                                blref = blobj

                                'check if we have to look for specific attribute to exist
                                Dim bExec As Boolean = True
                                ' The required-attribute test runs on the old reference before
                                ' anything is inserted, so a skipped reference gets no new
                                ' insertion and is neither erased nor counted.
                                If pMustHaveAttribute <> String.Empty Then
                                    Dim attref As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TORTERIOAcConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, blref.AttributeCollection, pMustHaveAttribute)
                                    If attref Is Nothing Then
                                        'block does not contain the required attribute... do NOT replace
                                        bExec = False
                                    End If
                                End If
                                If bExec = True Then
                                    ' iCount is incremented before the insertion. If an exception
                                    ' occurs later in the loop, control goes to the Catch and no
                                    ' count message is sent.
                                    iCount += 1
                                    ' Inserts at the old position, on the old layer, with unit
                                    ' scale and the old rotation. Layer, position and scale are
                                    ' adjusted below, so the unit scale is only a starting value.
                                    Dim NewBlockRefID As Autodesk.AutoCAD.DatabaseServices.ObjectId = TORTERIOAcConn.TORTERIOAcTools.BlockRefInsert(acTrans, AcadDoc, Nothing, pNewBlockName, blref.Position, blref.LayerId, New Geom.Scale3d(1, 1, 1), blref.Rotation, True)
                                    ' Reopened ForWrite because its layer, normal, position and
                                    ' scale are all assigned next.
                                    Dim NewBlockRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = acTrans.GetObject(NewBlockRefID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                                    ' oLayerId is valid only when NewLayer was set. For example,
                                    ' with NewLayer empty and old references on layers A and B,
                                    ' each new reference stays on A or B respectively.
                                    If oLayerId.IsValid Then
                                        NewBlockRef.LayerId = oLayerId
                                    Else
                                        NewBlockRef.LayerId = blref.LayerId
                                    End If

                                    'set normal of new block to old normal
                                    NewBlockRef.Normal = blref.Normal

                                    ' Example: with AttributeForBlockPosition set to POS and an
                                    ' old POS attribute whose text point is (10,5,0), the new
                                    ' reference moves to (10,5,0); an old reference without POS
                                    ' keeps its own insertion point.
                                    If pAttributeForBlockPosition = String.Empty Then
                                        NewBlockRef.Position = blref.Position
                                    Else
                                        Dim attref As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TORTERIOAcConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, blref.AttributeCollection, pAttributeForBlockPosition)
                                        If Not attref Is Nothing Then
                                            Dim ptNewPosition As Autodesk.AutoCAD.Geometry.Point3d = TORTERIOAcConn.TORTERIOAcTools.getTextPositionPoint2(attref)
                                            NewBlockRef.Position = ptNewPosition
                                        Else
                                            NewBlockRef.Position = blref.Position
                                        End If
                                    End If

                                    ' Example: BlkScale 2 scales the new reference by 2 through
                                    ' BlockRefScale, while BlkScale 0 passes the old reference's
                                    ' ScaleFactors to BlockRefScaleCOM instead.
                                    If pBlkScale <> 0 Then
                                        TORTERIOAcConn.TORTERIOAcTools.BlockRefScale(acTrans, NewBlockRef, pBlkScale)
                                    Else
                                        TORTERIOAcConn.TORTERIOAcTools.BlockRefScaleCOM(NewBlockRef, blref.ScaleFactors)
                                    End If

                                    ' Clearing happens before the transfer below, so transferred
                                    ' values overwrite the blanks and only tags that receive
                                    ' nothing stay empty. Attributes are opened ForRead and
                                    ' upgraded only when their text is not already empty.
                                    If pAttDefaultValueDelete = True Then
                                        For Each oId As Autodesk.AutoCAD.DatabaseServices.ObjectId In NewBlockRef.AttributeCollection
                                            Dim oDBobj As Autodesk.AutoCAD.DatabaseServices.DBObject = acTrans.GetObject(oId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                                            Dim attref As Autodesk.AutoCAD.DatabaseServices.AttributeReference = oDBobj
                                            Dim AttTextString As String = attref.TextString
                                            If AttTextString <> "" Then
                                                If Not attref.IsWriteEnabled Then attref.UpgradeOpen()
                                                attref.TextString = ""
                                            End If
                                        Next
                                    End If

                                    ' Example: 'TYPE|KIND;%BLOCKNAME%|SRC' copies the text, text
                                    ' position and rotation of the old TYPE into the new KIND, and
                                    ' writes the old reference's block name into SRC. The
                                    ' %BLOCKNAME% test ignores case, and a pair is skipped when
                                    ' either tag is missing on its reference.
                                    If pAttributesToTransfer <> String.Empty Then
                                        'add attribute values from old to new block
                                        Dim iAttCount As Integer
                                        For iAttCount = 0 To sAttributes.Length - 1
                                            If sAttributes(iAttCount).Contains("|") Then
                                                ' Only the first two pieces of an entry are used.
                                                ' "A|B|C" maps A to B, and "A|" gives an empty
                                                ' target name. Entries without '|' are skipped by
                                                ' the check above.
                                                Dim sAttOld As String = sAttributes(iAttCount).Split("|")(0)
                                                Dim sAttNew As String = sAttributes(iAttCount).Split("|")(1)
                                                If sAttOld.ToUpper <> "%BLOCKNAME%" Then
                                                    Dim oAttOld As Autodesk.AutoCAD.DatabaseServices.AttributeReference
                                                    oAttOld = TORTERIOAcConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, blref.AttributeCollection, sAttOld)
                                                    Dim oAttNew As Autodesk.AutoCAD.DatabaseServices.AttributeReference
                                                    ' The new attribute is fetched ForWrite because its
                                                    ' text, position and rotation are assigned; the old
                                                    ' one is only read.
                                                    oAttNew = TORTERIOAcConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, NewBlockRef.AttributeCollection, sAttNew, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                                                    If Not oAttNew Is Nothing AndAlso Not oAttOld Is Nothing Then
                                                        oAttNew.TextString = oAttOld.TextString
                                                        ' The position comes from the old attribute's text
                                                        ' point, so the text stays where it was even when
                                                        ' the new definition places that attribute
                                                        ' elsewhere.
                                                        TORTERIOAcConn.TORTERIOAcTools.setPositionPoint(oAttNew, TORTERIOAcConn.TORTERIOAcTools.getTextPositionPoint(oAttOld))
                                                        oAttNew.Rotation = oAttOld.Rotation
                                                    End If
                                                Else
                                                    'transfer blockname OLD into new attribute
                                                    TORTERIOAcConn.TORTERIOAcTools.BlockRefSetAttValue(acTrans, NewBlockRef.AttributeCollection, sAttNew, blref.Name, False)
                                                End If
                                            End If
                                        Next
                                    Else
                                        'transfer all attributes from OLD to NEW block
                                        Dim oIDAttRef As Autodesk.AutoCAD.DatabaseServices.ObjectId
                                        ' Without a mapping, each old attribute's text is written
                                        ' to the same tag on the new reference. Unlike the mapped
                                        ' branch, this one copies neither position nor rotation.
                                        For Each oIDAttRef In blref.AttributeCollection
                                            Dim attref As Autodesk.AutoCAD.DatabaseServices.AttributeReference
                                            attref = acTrans.GetObject(oIDAttRef, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                                            TORTERIOAcConn.TORTERIOAcTools.BlockRefSetAttValue(acTrans, NewBlockRef.AttributeCollection, attref.Tag, attref.TextString, False)
                                        Next
                                    End If


                                    ' Erasing comes last because the old reference's position,
                                    ' layer, normal, scale and attributes are all read above.
                                    If pDeleteOld Then
                                        If Not blref.IsWriteEnabled Then
                                            blref.UpgradeOpen()
                                        End If
                                        blref.Erase()
                                    End If
                                End If
                            Next

                        Else
                            'couldn't import blockdefinition into current drawing
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOMessaging.MessageAdd2("Fehler beim Importieren der Blockdefinition '" & pNewBlockName & "'.")
                            Else
                                TORTERIOMessaging.MessageAdd2("Error importing blockdefinition for blockname '" & pNewBlockName & "' into current drawing.")
                            End If
                        End If

                    End If

                    ' The commit that follows also runs when the new block could not be found or
                    ' imported. The count is 0 then, but anything already done through acTrans,
                    ' such as the layer created above, is kept.
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        ' The message names the filter string rather than the individual matched
                        ' block names, and it is sent before Commit.
                        TORTERIOAcConn.TORTERIOAcConn.AcSendMessage(pOldBlockName & " - Blöcke ersetzt: " & iCount.ToString)
                    Else
                        TORTERIOAcConn.TORTERIOAcConn.AcSendMessage(pOldBlockName & " - blocks replaced: " & iCount.ToString)
                    End If

                    'all blocks replaced... save changes
                    acTrans.Commit()

                Else
                    ' nothing found with actual filters
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        ' Reached when no references were collected; bRet is still set to True
                        ' afterwards, so an empty match does not count as a failure.
                        TORTERIOAcConn.TORTERIOAcConn.AcSendMessage("Keine Blöcke entsprechend der Filtereinstellungen gefunden ('" & OldBlockName & "/" & OldLayerName & "').")
                    Else
                        TORTERIOAcConn.TORTERIOAcConn.AcSendMessage("No blocks found ... matching to filter settings ('" & OldBlockName & "/" & OldLayerName & "').")
                    End If
                End If

                bRet = True
            Catch ex As Exception
                ' Any exception in the block lands here and skips Commit, and disposing the
                ' transaction in Finally then discards all changes, including a newly created
                ' layer.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Fehler beim ersetzen von Blöcken", ex)
                Else
                    TORTERIOMessaging.MessageAdd2("Error replacing bock(s)", ex)
                End If
                bRet = False
            Finally
                ' Both checks are needed because an exception can occur before either object is
                ' created.
                If Not acTrans Is Nothing Then
                    acTrans.Dispose()
                End If
                If Not dlock Is Nothing Then
                    dlock.Dispose()
                End If
            End Try

        End If

        Return bRet
    End Function
    ''' <summary>
    ''' The setter stores the value without checks; emptiness is tested only when executeFunction
    ''' runs.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
  ComponentModel.DisplayName("Blockname OLD"),
  System.ComponentModel.Description("Name of block to be replaced" & vbNewLine &
                                    "Name des zu ersetzenden Blockes"),
  ComponentModel.Category("Function-Details")>
    Public Property OldBlockName() As String
        Get
            Return pOldBlockName
        End Get
        Set(ByVal value As String)
            pOldBlockName = value
        End Set
    End Property
    ''' <summary>
    ''' Layer filter for the search; like the name filter, it must not be empty at run time.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
   ComponentModel.DisplayName("Layerfilter"),
   System.ComponentModel.Description("Layername(s) to find blocks for replacing." & vbNewLine &
                                     "Layer auf dem der alte Block liegt."),
   ComponentModel.Category("Function-Details")>
    Public Property OldLayerName() As String
        Get
            Return pOldLayerName
        End Get
        Set(ByVal value As String)
            pOldLayerName = value
        End Set
    End Property
    ''' <summary>
    ''' No existence check is made here; the name is resolved only during execution.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
   ComponentModel.DisplayName("Blockname NEW"),
   System.ComponentModel.Description("Name of new block to be used instead the old one" & vbNewLine &
                                     "Name des ein zu setzenden Blockes(Muss in der Zeichnung vorhanden sein)"),
   ComponentModel.Category("Function-Details")>
    Public Property NewBlockName() As String
        Get
            Return pNewBlockName
        End Get
        Set(ByVal value As String)
            pNewBlockName = value
        End Set
    End Property
    ''' <summary>
    ''' Shown in the grid as Attributes but backed by pAttributesToTransfer; its text is parsed per
    ''' reference in executeFunction.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
   ComponentModel.DisplayName("Attributes to replace"),
   System.ComponentModel.Description("Attributes to replace, format: AttNameOLD1|AttNameNEW1;AttNameOLD2|AttNameNEW2;..." & vbNewLine &
                                     "Altes Attribut|Neues Attribut;..."),
   ComponentModel.Category("Function-Details")>
    Public Property Attributes() As String
        Get
            Return pAttributesToTransfer
        End Get
        Set(ByVal value As String)
            pAttributesToTransfer = value
        End Set
    End Property
    ''' <summary>
    ''' Leaving it empty means no layer is created and each new reference keeps the old reference's
    ''' layer.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
 ComponentModel.DisplayName("Layername NEW"),
    System.ComponentModel.Description("Layername to be created for the new block-insertion" & vbNewLine &
                                      "Layer auf den der neue Block gelegt werden soll, wenn keine Angabe, dann wird der neue Block auf den Layer des alten Blocks gesetzt."),
  ComponentModel.Category("Function-Details")>
    Public Property NewLayer() As String
        Get
            Return pNewLayer
        End Get
        Set(ByVal value As String)
            pNewLayer = value
        End Set
    End Property
    <System.ComponentModel.Browsable(True),
    ComponentModel.DisplayName("Block OLD erase"),
    System.ComponentModel.Description("Erase old block-insertion after replacement" & vbNewLine & "Sollen ersetzte Blöcke gelöscht werden"),
  ComponentModel.Category("Function-Details")>
    Public Property DeleteOld() As Boolean
        Get
            Return pDeleteOld
        End Get
        Set(ByVal value As Boolean)
            pDeleteOld = value
        End Set
    End Property
    ''' <summary>
    ''' Negative values show a message box and leave the previous scale unchanged, while 0 and
    ''' positive values are stored. For example, setting -1 while the scale is 2 keeps 2.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
    ComponentModel.DisplayName("Block NEW Scalefactor"),
   System.ComponentModel.Description("Scalefactor for new block, 0...scalefactor will be used from old block, every value > 0 ... this scalefactor will be used for the new block" & vbNewLine & "Skalierung für die neue Blockeinfügung, Wert 0 bedeutet, dass die Skalierungseinstellung des alten Blocks übernommen wird, jeder Wert > 0 wird direkt verwendet."),
   ComponentModel.Category("Function-Details")>
    Public Property BlkScale() As Double
        Get
            Return pBlkScale
        End Get
        Set(ByVal value As Double)
            If value < 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Block NEW - Scalefactor muss > 0.0 sein.")
                Else
                    MsgBox("Block NEW - Scalefactor has to be > 0.0")
                End If
            Else
                pBlkScale = value
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue(False),
    ComponentModel.DisplayName("Attribute clear default value"),
    System.ComponentModel.Description("Attribute-Definitions can hold predefined values, these can be cleared by setting this property to TRUE" & vbNewLine & "Attribute des neuen Blocks können Vorgabewerte enthalten, sollen diese geleert werden?"),
    ComponentModel.Category("Function-Details")>
    Public Property AttDefaultValueDelete() As Boolean
        Get
            Return pAttDefaultValueDelete
        End Get
        Set(ByVal value As Boolean)
            pAttDefaultValueDelete = value
        End Set
    End Property
    ''' <summary>
    ''' Holds a tag name, not a position; the lookup happens separately for each old reference.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue(False),
    ComponentModel.DisplayName("Set Blockposition to Attributeposition"),
    System.ComponentModel.Description("Set position of the block to position of an attribute(if empty blockposition is used)" & vbNewLine & "Die Blockposition wird auf die Position des angegeben Attributes gesetzt(wenn leer wird die Blockposition verwendet)"),
    ComponentModel.Category("Function-Details")>
    Public Property AttributeForBlockPosition() As String
        Get
            Return pAttributeForBlockPosition
        End Get
        Set(ByVal value As String)
            pAttributeForBlockPosition = value
        End Set
    End Property
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue(False),
    ComponentModel.DisplayName("Search Modelspace only"),
    System.ComponentModel.Description("Search for old blocks in Modelspace only" & vbNewLine & "Alte Blöcke nur im Modelbereich suchen"),
    ComponentModel.Category("Function-Details")>
    Public Property SearchModelSpaceOnly() As Boolean
        Get
            Return pSearchModelSpaceOnly
        End Get
        Set(ByVal value As Boolean)
            pSearchModelSpaceOnly = value
        End Set
    End Property
    ''' <summary>
    ''' Holds a tag name tested on each old reference at run time; empty disables the test.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
System.ComponentModel.DefaultValue(False),
ComponentModel.DisplayName("Sourceblock must include attribute"),
System.ComponentModel.Description("Just replace if sourceblock contains attribute" & vbNewLine & "Nur ersetzen wenn der Quellblock das Attribut enthält"),
ComponentModel.Category("Function-Details")>
    Public Property MustHaveAttribute() As String
        Get
            Return pMustHaveAttribute
        End Get
        Set(ByVal value As String)
            pMustHaveAttribute = value
        End Set
    End Property
End Class

' Adds a configurable attribute to existing block references in an AutoCAD drawing, and optionally
' to their block definitions. The public properties at the end expose the private fields to a
' property grid. executeFunction first validates those fields, chaining each check on the success
' flag so only the first failure is reported. It then takes a document lock and a single
' transaction, collects matching block references, adds a definition attribute once per block
' name, and adds an attribute reference to each reference that lacks the tag. GetBlkcenter is only
' called when the centre option is set, and every user-facing text is picked by a "DE"
' language-code prefix.
Imports System.ComponentModel
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Marked serializable, so a formatter that honours the attribute can persist the private field
''' values with the object.
''' </summary>
<Serializable>
Public Class AcScriptObjects_AddAttributes
    Inherits CBoxBase


    ''' <summary>
    ''' The layer filter has each ';' turned into ',' before it reaches both selection helpers.
    ''' </summary>
    Private pSearchLayerName As String = ""     'hier kann ein Layername definiert werden, nach welchem gefiltert wird, wenn eine Blockgruppe gesucht wird. Es kann ein  Mehrfacheintrag vorgenommen werden und kann auch WildChart enthalten
    ''' <summary>
    ''' The plain-name search gets this filter as typed, while the dynamic-block search gets it with
    ''' ';' replaced by ','.
    ''' </summary>
    Private pSearchBlkName As String = ""       'Semikolon oder Beistrich getrennter Name von Blöcken (unter denen eine Liste gesucht wird), kann auch WildChar enthalten
    Private pAttTag As String = ""              'Bezeichnung des Tags des Attributes
    ''' <summary>
    ''' This field has no initial value, so it stays Nothing until set, and executeFunction refuses
    ''' to run while it is Nothing or empty.
    ''' </summary>
    Private pAttLayer As String                 'Layer, auf dem das neue Attribut gezeichnet werden soll
    Private pUseCenterpoint As Boolean = False  'Attribut auf das geometrischen Zentrum des Blocks setzen
    ''' <summary>
    ''' Must be above zero to pass validation. References scale it by the absolute X scale of their
    ''' block, while definitions use it unscaled.
    ''' </summary>
    Private pAttSize As Double = 1.0            'Texthoehe für das neue Attribut
    ''' <summary>
    ''' Must be above zero to pass validation, so the later "&gt; 0" guards always hold when they
    ''' run.
    ''' </summary>
    Private pAttWidth As Double = 1.0           'Textbreitenfaktor für das neue Attribut
    Private pAttText As String = ""             'Inhalt des neuen Attributes
    Private pAdd2BlockDef As Boolean = True     'Flag, ob das neue Attribut auch der Blockdefinition hinzugefügt werden soll (sonst würde ATTSYNC unter Umständen das neue Attribut wieder entfernen)
    Private pAttOffsetX As Double = 0           'Versatz in x-Richtung, bezogen auf den Einfügepukt bzw. auf den geom. Mittelpunkt des Blocks
    Private pAttOffsetY As Double = 0           '                                                y-------------------------
    ''' <summary>
    ''' Converted to radians as degrees / 180 * π, so 90 becomes about 1.571.
    ''' </summary>
    Private pAttRotDegree As Double = 0         'Drehung des Attributes in Grad
    ''' <summary>
    ''' A two-letter code: the first letter picks the row (L lower, M middle, U upper) and the
    ''' second picks the column (L, C, R). Any other value falls back to bottom-left in both Select
    ''' Case blocks.
    ''' </summary>
    Private pAttAlignment As String = "MC"      'neue Lage des Attributes relativ zum Einfügepunkt



    ''' <summary>
    ''' The language test upper-cases the short code first, so "de" and "De" also give the German
    ''' name.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                Return "Attribut hinzufügen"
            Else
                Return "Add attribute"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Puts the group name and a line break in front of the localised sentence.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                Return AcScriptItemGroupName & ": " & vbCrLf &
                       "Attribut zu bestehenden Blockeinfügungen/Blockdefinitionen hinzufügen"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf &
                       "Add an attribute to existing block-insertions/-definitions."
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' Looks up the group name in a constants table by the integer form of the language
            ' code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCKATT(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Plural display form, kept separate from the singular item name above.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                Return "Attribute hinzufügen"
            Else
                Return "Add attributes"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        ' Builds a localised help text line by line with vbCrLf, where blank lines separate the
        ' paragraphs.
        Dim lstr As String = ""

        If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
            lstr = "Diese Funktion fügt ein neues Attribut an bestehende Blockeinfügungen und Blockdefinitionen hinzu."
            lstr &= vbCrLf
            lstr &= vbCrLf & "Es wird nach Blöcken gesucht, die dem Blocknamen und -layerfilter entsprechen. Diese Filter können einfache Namen sein, bei Mehrfachangaben sollten diese durch ';' getrennt sein (bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden."
            lstr &= vbCrLf & "Diesen Blöcken werden dann das neue Attribut zugeordnet."
            lstr &= vbCrLf
            lstr &= vbCrLf & "Neben den Einstellungen des neuen Attributs selbst (Name, Layer, Texthöhe, Textbreitenfaktor, Drehung) kann die Einfügeposition"
            lstr &= vbCrLf & "   am Einfügepunkt des Blocks"
            lstr &= vbCrLf & "   am geometrischen Zentrum des Blocks"
            lstr &= vbCrLf & "gewählt werden, plus ein Versatz davon in X- und Y-Richtung"
            lstr &= vbCrLf
            lstr &= vbCrLf & "Textstil wird der verwendet, der als aktuell eingestellt ist (bei Bedarf vorher aktiv den gewünschten Textstil aktiv setzen)."
            lstr &= vbCrLf
            lstr &= vbCrLf & "Existiert bereits ein Attribut mit diesem Namen, wird es nicht erneut hinzugefügt."
        Else
            lstr = "This function appends a new attribute to existing block-insertions as well as block-definitions."
            lstr &= vbCrLf
            lstr &= vbCrLf & "It will search for block-insertions defined by layer-filter as well as blockname-filter. These filters can have single names as well as multiple names separated by ';' and can also contain wild-char ';' and '?'."
            lstr &= vbCrLf & "The new attribut will be added to the block-insertions found by these filters (and to the block-definitions if that is defined in the CBox function properties."
            lstr &= vbCrLf
            lstr &= vbCrLf & "Besides of the settings for the attribute itself (name, layer, textheight, text-widthfactor, rotation) the"
            lstr &= vbCrLf & "   attribute insertion point can be defined to be placed ...:"
            lstr &= vbCrLf & "   - at the insertion point of the block itself or"
            lstr &= vbCrLf & "   - at the geometric center of the block geometry"
            lstr &= vbCrLf & "additional to that an offset in x- and y-direction can be added"
            lstr &= vbCrLf
            lstr &= vbCrLf & "The attribute will be based on the current textstyle (in case a different one is needed please make this other textstyle active before"
            lstr &= vbCrLf
            lstr &= vbCrLf & "If an attribute with this name already exists, it will not be added again."
        End If

        Return lstr
    End Function


    '################################################################################################################################################
    'Diese Funktion wird automatisch einmal nach dem Laden des Objektes aufgerufen
    '################################################################################################################################################
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        ' Does no setup: the Try only sets the flag, so the method reports success.
        Dim successful As Boolean = False

        Try


            '-------------------------
            'alles i.O.
            successful = True

        Catch ex As Exception

        End Try
        Return successful
    End Function

    ''' <summary>
    ''' Returns False when any validation fails, and in that case no lock or transaction is taken
    ''' and nothing changes. It also returns False when an exception occurs during editing.
    ''' Otherwise it returns True, even when no block matched.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim successful As Boolean = True
        Dim ta As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim acdoclock As DocumentLock = Nothing

        '***********************************
        'Plausibilität überpruefen und evtl. Vorarbeiten treffen
        If (successful) Then
            ' The tag is required because both the existence checks and the new objects depend on
            ' it.
            If (String.IsNullOrEmpty(pAttTag)) Then
                successful = False
                If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Name für Attribut angegeben, Funktion abgebrochen.", Nothing, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("No name for attribute defined, function cancelled.", Nothing, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                End If
            End If
        End If
        'Textgröße Attribut
        If (successful) Then
            ' A height of 0 or less stops the run here. For example, -1 is rejected before the
            ' drawing is touched.
            If (pAttSize <= 0) Then
                successful = False
                If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine (gültige) Texthöhe für Attribut angegeben, muss > 0.0 sein, Funktion abgebrochen.", Nothing, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("No (valid) height defined for attribute, has to be > 0.0, function cancelled.", Nothing, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                End If
            End If
        End If
        'Textbreitenfaktor für Text
        If (successful) Then
            If (pAttWidth <= 0) Then
                successful = False
                If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein (gültiger) Textbreitenfaktor für Attribut angegeben, muss > 0.0 sein, Funktion abgebrochen.", Nothing, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("No (valid) width-factor defined for attribute, has to be > 0.0, function cancelled.", Nothing, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                End If
            End If
        End If
        'Layername für Text
        If (successful) Then
            ' Checked last, so this message only appears when the tag, height and width factor are
            ' all valid.
            If (String.IsNullOrEmpty(pAttLayer)) Then
                successful = False
                If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein (gültiger) Layername für Attribut angegeben, Funktion abgebrochen.", Nothing, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("No (valid) layername defined for attribute, function cancelled.", Nothing, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                End If
            End If
        End If

        If (successful) Then
            Try
                ' The lock is taken before the transaction starts. The Finally block disposes them
                ' in reverse order: transaction first, then lock.
                acdoclock = AcadDoc.LockDocument()

                'Transaktion starten
                ta = AcadDoc.Database.TransactionManager.StartTransaction()

                'Blöcke in der Sicht suchen und Blockeinfügungen holen. Das tun wir hier mit einer sehr breiten Übergabe. Wir filtern später.
                'Hier suchen wir ohne Prüfung der Parameter
                Dim ss As SelectionSet
                ' Stays Nothing only if the first search returns Nothing and the second branch is
                ' not reached, which is covered by the Nothing check below.
                Dim objCollection As DBObjectCollection = Nothing
                ' The plain-name search runs first. The dynamic-block search only runs when this
                ' one yields Nothing or no ids, so a drawing with both kinds of match only has the
                ' plain matches processed.
                ss = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, pSearchBlkName, pSearchLayerName.Replace(";", ","), True, False, "")
                If (Not ss Is Nothing AndAlso ss.GetObjectIds.Length > 0) Then
                    ' The objects are opened for write in this transaction because attributes are
                    ' appended to the references.
                    objCollection = TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, ta, OpenMode.ForWrite)
                Else
                    ' The dynamic search returns ids instead of a selection set, so each id is
                    ' opened for write one by one into a new collection.
                    Dim idsDyn As ObjectIdCollection = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, ta, pSearchBlkName.Replace(";", ","), pSearchLayerName.Replace(";", ","), False, False, "")
                    objCollection = New DBObjectCollection()
                    For Each Id As ObjectId In idsDyn
                        objCollection.Add(ta.GetObject(Id, OpenMode.ForWrite))
                    Next
                End If

                'die gefundenen Blöcke bearbeiten
                '----------------------------------------------
                If (Not objCollection Is Nothing) Then
                    If (objCollection.Count > 0) Then
                        ' Holds the names of block definitions already handled in this run.
                        Dim stCol As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection()

                        ' The layer is resolved once, before the loop, so every new definition and
                        ' reference shares it. It is only resolved when at least one object
                        ' matched.
                        Dim neuLayerId As ObjectId = CBoxToolsCAD.createLayer(ta, AcadDoc.Database, pAttLayer, True)
                        If (Not neuLayerId.IsValid) Then
                            If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Layer für Attribut konnte nicht erstellt werden, Attribut wurde auf dem aktuellen Layer erstellt.", Nothing, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                            Else
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Layer for Attribut could not be created, current layer was used instead.", Nothing, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                            End If
                            ' Falls back to the database's current layer. The run continues
                            ' instead of aborting.
                            neuLayerId = AcadDoc.Database.Clayer
                        End If

                        ' Every object is typed as Entity here, and anything that is not a
                        ' BlockReference is passed over without change.
                        For Each tentyobj As Autodesk.AutoCAD.DatabaseServices.Entity In objCollection
                            If (TypeOf tentyobj Is BlockReference) Then
                                Dim blk As BlockReference = CType(tentyobj, BlockReference)

                                'Die Blockdefinition an die Liste der -änderungen hinzufügen um zu verhindern, das der selbe Block nicht mehrfach bearbeitet wird
                                If (pAdd2BlockDef) Then
                                    ' The name is recorded once its definition has been
                                    ' checked, whether or not an attribute was added. This
                                    ' keeps each definition from being handled more than once
                                    ' per run (a dynamic one once per anonymous state, whose
                                    ' check then finds the tag). The lookup is case-sensitive.
                                    If (Not stCol.Contains(blk.Name)) Then 'die Blockdefinition wurde noch nicht bearbeitet

                                        'kontrollieren, ob es das entsprechende Attribut bereits gibt, dann müssen wir es hier nicht anlegen
                                        Dim attExists As Boolean = False
                                        ' The definition is opened for write because a new
                                        ' attribute definition may be appended to it; for a
                                        ' dynamic placement it is the dynamic definition, not
                                        ' the anonymous state that is rebuilt from it.
                                        Dim tblk As BlockTableRecord = ta.GetObject(blk.DynamicBlockTableRecord, OpenMode.ForWrite)
                                        ' Walks every entity of the definition. The tag comparison
                                        ' lowercases both sides, so "NAME" matches "name", and the
                                        ' loop goes on after a match.
                                        For Each bid As ObjectId In tblk
                                            Dim bobj As Autodesk.AutoCAD.DatabaseServices.Entity = ta.GetObject(bid, OpenMode.ForRead)
                                            If (TypeOf bobj Is Autodesk.AutoCAD.DatabaseServices.AttributeDefinition) Then
                                                Dim bAtt As AttributeDefinition = CType(bobj, AttributeDefinition)
                                                If (bAtt.Tag.ToLower = pAttTag.ToLower) Then
                                                    attExists = True
                                                End If
                                            End If
                                        Next
                                        If (Not attExists) Then 'das Attribut gibt es noch nicht, wir müssen es anlegen
                                            ' Placed relative to the definition's origin at
                                            ' (OffsetX, OffsetY, 0). The centre-point option is
                                            ' not applied here, and the height is used without any
                                            ' reference scale.
                                            Dim brattdef As New Autodesk.AutoCAD.DatabaseServices.AttributeDefinition()
                                            brattdef.Tag = pAttTag
                                            brattdef.LayerId = neuLayerId
                                            brattdef.Height = pAttSize
                                            If (pAttWidth > 0) Then
                                                brattdef.WidthFactor = pAttWidth
                                            End If
                                            ' This mapping is repeated for the reference below, so
                                            ' both blocks must change together to keep definition
                                            ' and reference alike.
                                            Select Case pAttAlignment
                                                Case "LL"
                                                    brattdef.Justify = AttachmentPoint.BottomLeft
                                                Case "LC"
                                                    brattdef.Justify = AttachmentPoint.BottomCenter
                                                Case "LR"
                                                    brattdef.Justify = AttachmentPoint.BottomRight
                                                Case "ML"
                                                    brattdef.Justify = AttachmentPoint.MiddleLeft
                                                Case "MC"
                                                    brattdef.Justify = AttachmentPoint.MiddleMid
                                                Case "MR"
                                                    brattdef.Justify = AttachmentPoint.MiddleRight
                                                Case "UL"
                                                    brattdef.Justify = AttachmentPoint.TopLeft
                                                Case "UC"
                                                    brattdef.Justify = AttachmentPoint.TopCenter
                                                Case "UR"
                                                    brattdef.Justify = AttachmentPoint.TopRight
                                                Case Else
                                                    brattdef.Justify = AttachmentPoint.BottomLeft
                                            End Select
                                            ' The offset point is set after Justify, because the
                                            ' anchor that gets placed depends on the
                                            ' justification.
                                            TORTERIOAcadConn.TORTERIOAcTools.setPositionPoint(brattdef, New Point3d(pAttOffsetX, pAttOffsetY, 0))
                                            ' Adds the configured angle in radians to the new
                                            ' object's rotation. For example, 45 degrees adds
                                            ' about 0.785.
                                            brattdef.Rotation += (pAttRotDegree / 180 * Math.PI)
                                            tblk.AppendEntity(brattdef)
                                            ' Registering the object with the transaction means it
                                            ' is committed or discarded along with the rest of the
                                            ' run.
                                            ta.AddNewlyCreatedDBObject(brattdef, True)
                                        End If
                                        ' The name is recorded whether or not a definition
                                        ' attribute was created, so the tag scan above runs at
                                        ' most once per name.
                                        stCol.Add(blk.Name)
                                    End If
                                End If

                                'Die neue Attribut erstellen
                                Dim attsref As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(ta, blk.AttributeCollection, pAttTag, OpenMode.ForRead)
                                If (attsref Is Nothing OrElse attsref.IsErased) Then
                                    'Ermitteln der Postion des Attributes
                                    Dim AttPos As New Autodesk.AutoCAD.Geometry.Point3d
                                    ' The base point is either the measured centre of the
                                    ' reference's geometry or its insertion point.
                                    If (pUseCenterpoint) Then 'der geometrische Mittelpunkt des Block soll als Attributebene verwendet werden
                                        AttPos = GetBlkcenter(AcadDoc, blk, ta)
                                    Else
                                        AttPos = blk.Position
                                    End If
                                    ' The offset is added in world X and Y without turning it by
                                    ' the block's rotation, and Z is forced to 0. For example, a
                                    ' block at (10,5,3) with offset (2,-1) gives (12,4,0).
                                    AttPos = New Point3d(AttPos.X + pAttOffsetX, AttPos.Y + pAttOffsetY, 0.0)

                                    ' Created with empty text and the tag, and the text is
                                    ' replaced by the configured value a few lines below.
                                    Dim bratt As New Autodesk.AutoCAD.DatabaseServices.AttributeReference(AttPos, "", pAttTag, Nothing)
                                    bratt.Rotation += (pAttRotDegree / 180 * Math.PI)
                                    bratt.LayerId = neuLayerId
                                    ' For example, a height of 2.5 on a reference with X scale -2
                                    ' gives 5. The Y scale is ignored.
                                    bratt.Height = pAttSize * Math.Abs(blk.ScaleFactors.X)        'hier wird nur auf die x-skalierung zurückgegriffen
                                    If (pAttWidth > 0) Then
                                        bratt.WidthFactor = pAttWidth
                                    End If
                                    bratt.TextString = pAttText
                                    Select Case pAttAlignment
                                        Case "LL"
                                            bratt.Justify = AttachmentPoint.BottomLeft
                                        Case "LC"
                                            bratt.Justify = AttachmentPoint.BottomCenter
                                        Case "LR"
                                            bratt.Justify = AttachmentPoint.BottomRight
                                        Case "ML"
                                            bratt.Justify = AttachmentPoint.MiddleLeft
                                        Case "MC"
                                            bratt.Justify = AttachmentPoint.MiddleMid
                                        Case "MR"
                                            bratt.Justify = AttachmentPoint.MiddleRight
                                        Case "UL"
                                            bratt.Justify = AttachmentPoint.TopLeft
                                        Case "UC"
                                            bratt.Justify = AttachmentPoint.TopCenter
                                        Case "UR"
                                            bratt.Justify = AttachmentPoint.TopRight
                                        Case Else
                                            bratt.Justify = AttachmentPoint.BottomLeft
                                    End Select
                                    ' The position is set again after Justify, for the same reason
                                    ' as for the definition.
                                    TORTERIOAcadConn.TORTERIOAcTools.setPositionPoint(bratt, AttPos)
                                    ' This replaces the rotation set a few lines above with an
                                    ' absolute value: the block rotation plus the configured
                                    ' angle. For example, a block at 30 degrees with Rotation 15
                                    ' ends at 45 degrees, expressed in radians.
                                    bratt.Rotation = blk.Rotation + (pAttRotDegree / 180 * Math.PI)
                                    ' The reference is appended to the block's attribute
                                    ' collection before being registered with the transaction.
                                    blk.AttributeCollection.AppendAttribute(bratt)
                                    ta.AddNewlyCreatedDBObject(bratt, True)
                                End If


                            End If
                        Next 'alle Bearbeitungsobjekte durchgehen

                    End If 'von obj.coll.Count>0
                End If '#### objCollection.IsNothing

                ' Only reached when no exception occurred, so all additions of the run are saved
                ' together.
                ta.Commit()
                successful = True

            Catch ex As Exception
                If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Hinzufügen eines Attributs.", ex, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error adding an attribute.", ex, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                End If
                ' The transaction is disposed below without a commit, so none of this run's
                ' additions are kept.
                successful = False
            Finally
                'ta muss disposed werden, ansonsten erhalten wir einen enormen Memory-Leak
                If (Not ta Is Nothing) Then ta.Dispose()
                If (Not acdoclock Is Nothing) Then acdoclock.Dispose()
            End Try
        End If

        Return successful
    End Function

    ''' <summary>
    ''' Explodes the reference into pieces, joins the extents of every non-text piece, and returns
    ''' the X/Y midpoint with Z set to 0. For example, pieces spanning (0,0) to (4,2) give (2,1,0).
    ''' </summary>
    Private Function GetBlkcenter(ByVal acaddoc As Document, ByVal blk As BlockReference, ByVal ta As Transaction) As Point3d
        Try
            Dim coll As DBObjectCollection = Nothing
            coll = TORTERIOAcadConn.TORTERIOAcTools.BlockRefExplode(ta, acaddoc.Database, blk)
            ' Empty extents (minimum above maximum), so only the pieces span them.
            Dim geoext As New Autodesk.AutoCAD.DatabaseServices.Extents3d(New Point3d(Double.MaxValue, Double.MaxValue, Double.MaxValue), New Point3d(Double.MinValue, Double.MinValue, Double.MinValue))
            For Each ntyobj As Autodesk.AutoCAD.DatabaseServices.Entity In coll
                ' Text and attribute pieces are left out so that labels do not pull the centre.
                If (TypeOf ntyobj Is DBText OrElse TypeOf ntyobj Is AttributeReference) Then
                Else
                    geoext.AddExtents(ntyobj.GeometricExtents)
                End If
                ' Each piece is erased once it has been measured, whether or not it counted toward
                ' the extents.
                ntyobj.Erase()
            Next
            'den geometrischen Mittelpunkt ermitteln
            Return New Point3d((geoext.MinPoint.X + geoext.MaxPoint.X) / 2, (geoext.MinPoint.Y + geoext.MaxPoint.Y) / 2, 0)
        Catch ex As Exception
            If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Berechnung des geometrischen Mittelpunkt des Blocks (der Blockeinfügung)", ex, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evaluating the center of the block (block-insertion)", ex, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
            End If
            ' On any failure the insertion point is used instead, and the caller's offset is
            ' applied from there.
            Return blk.Position
        End Try
    End Function

    ''' <summary>
    ''' Like the other properties below, the setter stores the value without checks; executeFunction
    ''' does the validation when it runs.
    ''' </summary>
    <Browsable(True) _
        , DisplayName("Block Layername") _
        , Description("Layername of blocks to modify.") _
        , Category("Function-Details") _
    > Public Property SearchLayerName() As String
        Get
            Return pSearchLayerName
        End Get
        Set(ByVal value As String)
            pSearchLayerName = value
        End Set
    End Property

    ''' <summary>
    ''' Several names can be given separated by ';', and wildcards are passed through to the search
    ''' helpers.
    ''' </summary>
    <Browsable(True) _
        , DisplayName("Blockname") _
        , Description("Name of blocks to modify.") _
        , Category("Function-Details") _
    > Public Property SearchBlkName() As String
        Get
            Return pSearchBlkName
        End Get
        Set(ByVal value As String)
            pSearchBlkName = value
        End Set
    End Property

    ''' <summary>
    ''' Must not be empty for the step to run. Existing tags are matched case-insensitively in
    ''' definitions.
    ''' </summary>
    <Browsable(True) _
        , DisplayName("Attributename") _
        , Description("Name of new attribute / Attributsbezeichnung.") _
        , Category("Function-Details") _
    > Public Property AttTag() As String
        Get
            Return pAttTag
        End Get
        Set(ByVal value As String)
            pAttTag = value
        End Set
    End Property

    ''' <summary>
    ''' The layer is resolved or created during the run; if that fails, the current layer is used.
    ''' </summary>
    <Browsable(True) _
        , DisplayName("Attribute-Layer") _
        , Description("Layer to be used for the new attribute.") _
        , Category("Function-Details") _
    > Public Property AttLayer() As String
        Get
            Return pAttLayer
        End Get
        Set(ByVal value As String)
            pAttLayer = value
        End Set
    End Property

    ''' <summary>
    ''' Values of 0 or less are accepted here but stop the run in executeFunction.
    ''' </summary>
    <Browsable(True) _
        , DisplayName("Attribute-Textheight") _
        , Description("Textheight of new attribute / Texthöhe des Attributs.") _
        , Category("Function-Details") _
    > Public Property AttSize() As Double
        Get
            Return pAttSize
        End Get
        Set(ByVal value As Double)
            pAttSize = value
        End Set
    End Property

    <Browsable(True) _
        , DisplayName("Attribute-Textwidthfactor") _
        , Description("Textwidth-factor for new attributes / Textbreitenfaktor.") _
        , Category("Function-Details") _
    > Public Property AttWidth() As Double
        Get
            Return pAttWidth
        End Get
        Set(ByVal value As Double)
            pAttWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Edited in the grid through the named converter type. Values outside the nine codes end as
    ''' bottom-left.
    ''' </summary>
    <Browsable(True) _
        , DisplayName("Attribute-Alignment") _
        , Description("Alignment for new attributes / Attributausrichtung.") _
        , Category("Function-Details") _
        , TypeConverter(GetType(CBoxToolsCAD.CBoxTypeConverters.AcTextAlignmentConverter)) _
    > Public Property AttAlignment() As String
        Get
            Return pAttAlignment
        End Get
        Set(ByVal value As String)
            pAttAlignment = value
        End Set
    End Property

    ''' <summary>
    ''' Added to the X of both the definition position and the reference position, in world units
    ''' for the reference.
    ''' </summary>
    <Browsable(True) _
        , DisplayName("OffsetX") _
        , Description("Offset in X direction / Versatz in X-Richtung.") _
        , Category("Function-Details") _
    > Public Property OffsetX() As Double
        Get
            Return pAttOffsetX
        End Get
        Set(ByVal value As Double)
            pAttOffsetX = value
        End Set
    End Property

    <Browsable(True) _
        , DisplayName("OffsetY") _
        , Description("Offset in Y direction / Versatz in Y-Richtung.") _
        , Category("Function-Details") _
    > Public Property OffsetY() As Double
        Get
            Return pAttOffsetY
        End Get
        Set(ByVal value As Double)
            pAttOffsetY = value
        End Set
    End Property

    ''' <summary>
    ''' Stored in degrees and converted to radians when attributes are created.
    ''' </summary>
    <Browsable(True) _
        , DisplayName("Rotation") _
        , Description("Rotation (Degree) / Drehung (Angabe in Grad)") _
        , Category("Function-Details") _
    > Public Property Rotation() As Double
        Get
            Return pAttRotDegree
        End Get
        Set(ByVal value As Double)
            pAttRotDegree = value
        End Set
    End Property

    ''' <summary>
    ''' Only the new attribute reference gets this text; the new definition does not receive it.
    ''' </summary>
    <Browsable(True) _
        , DisplayName("Attribute-Value") _
        , Description("Value of new Attribute / Wert des neuen Attributs.") _
        , Category("Function-Details") _
    > Public Property AttText() As String
        Get
            Return pAttText
        End Get
        Set(ByVal value As String)
            pAttText = value
        End Set
    End Property

    ''' <summary>
    ''' Affects only where the references are placed. The definition attribute always sits at the
    ''' offset from the block origin.
    ''' </summary>
    <Browsable(True) _
        , DisplayName("Attribute on BlockCenter") _
        , Description("Define insertion point of the new attribute to the geom. center (of the block-geometry) = TRUE" & vbCrLf & "or set the attribute onto block-basepoint = FALSE." & vbCrLf & "Einfügepunkt des neuen Attributs auf geometrisches Zentrum setzen (=  TRUE) oder bezogen auf Block-Einfügepunkt (=FALSE)") _
        , Category("Function-Details") _
    > Public Property UseCenterpoint() As Boolean
        Get
            Return pUseCenterpoint
        End Get
        Set(ByVal value As Boolean)
            pUseCenterpoint = value
        End Set
    End Property

    ''' <summary>
    ''' When False, definitions are neither opened nor changed, and the name list goes unused.
    ''' </summary>
    <Browsable(True) _
        , DisplayName("Attribute add to BlockDef") _
        , Description("Add the attribut also to the block-defintion, not only to the block-insertions (to prevent that the new attributes are removed by ATTSYNC)" & vbCrLf & "Attribut auch der Blockdefinition hinzufügen, nicht nur der Blockeinfügung (um auszuschließen, dass ATTSYNC dieses neue Attribut wieder entfernt).") _
        , Category("Function-Details") _
    > Public Property Add2BlockDef() As Boolean
        Get
            Return pAdd2BlockDef
        End Get
        Set(ByVal value As Boolean)
            pAdd2BlockDef = value
        End Set
    End Property

End Class

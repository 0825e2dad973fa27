' Three script commands for the AutoCAD editor, each derived from CBoxBase, that rewrite block
' references in the active drawing. Each executeFunction follows the same sequence: it starts a
' transaction, locks the document, opens model space, ensures a layer exists, selects block
' references through getSelectionSet_ByBlockNames and then loops over them opened for write. It
' commits only at the end, so an exception anywhere leaves the drawing unchanged. The first
' command replaces references with a new block placed on their circle, the second erases
' references with few attributes, and the third adds up to two new blocks for each reference,
' carrying over its attribute values.
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports ACBL = Autodesk.AutoCAD.BoundaryRepresentation
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports CBoxToolsCAD.CBoxToolsCAD
Imports CBoxToolsCAD.CBoxConstants
Imports TORTERIOStringLib


''' <summary>
''' Command that swaps each selected reference containing a circle for an "IA_MO_ARBPL" reference,
''' carrying over all of its attribute values.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_VELDALIX_Tools
    Inherits CBoxBase

    Private pLayer As String = ""
    Private pBlockName As String = ""

    Private pRotation As Double = 0
    Private pScale As Double = 1
    Private pInsX As Double = 0
    Private pInsY As Double = 0
    Private pInsZ As Double = 0


    ''' <summary>
    ''' Both language branches return the same text; the language test is a case-insensitive prefix
    ''' check on LanguageCodeShort.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "AP-Blöcke tauschen"
            Else
                Return "AP-Blöcke tauschen"
            End If

        End Get
    End Property

    ''' <summary>
    ''' Prefixes the group name and a line break to the item text, so the description depends on the
    ''' group for the current language.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf &
                    "AP-Blöcke tauschen"

            Else
                Return AcScriptItemGroupName & ": " & vbCrLf &
                    "AP-Blöcke tauschen"
            End If

        End Get

    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group label is looked up by the integer language code, so all three commands
            ' here fall in the same block group.
            Return CBoxConstants.CBoxGroupName_BLOCK(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            ' No condition is checked, so the command is offered as enabled in every drawing.
            Dim bReturn As Boolean = True

            Return bReturn
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "AP-Blöcke tauschen"
            Else
                Return "AP-Blöcke tauschen"
            End If


        End Get
    End Property

    ''' <summary>
    ''' The long description is the item text followed by a CRLF.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim sSTR As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            sSTR = "AP-Blöcke tauschen"

            sSTR += vbCrLf
        Else
            sSTR = "AP-Blöcke tauschen"

            sSTR += vbCrLf
        End If


        Return sSTR


    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*;IXLALIX"

        End Get
    End Property


    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-05-24"
        End Get

    End Property


    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2019-05-24"
        End Get

    End Property

    ''' <summary>
    ''' Path is ignored and nothing in the Try block can throw, so the method returns True.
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
    ''' Returns True when the transaction commits and False when any step throws; in that case
    ''' nothing is written to the drawing.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim bReturn As Boolean = True
        Dim btrModelSpace As BlockTableRecord
        Dim oLayer As ObjectId
        Dim ts As Transaction = Nothing
        Dim mDocumentLock As DocumentLock = Nothing
        Dim ed As Editor
        Dim ss As SelectionSet
        Dim oDBObjColl_Sorted As DBObjectCollection

        Try
            ' The transaction and the document lock are both disposed in Finally, whichever way
            ' the Try block exits.
            ts = AcadDoc.Database.TransactionManager.StartTransaction
            mDocumentLock = AcadDoc.LockDocument

            ' Model space is opened for write because insertBlockRef appends the new references to
            ' it.
            btrModelSpace = getModelSpace(ts, AcadDoc.Database, OpenMode.ForWrite)

            ' The ObjectId returned here is the layer given to every inserted replacement block.
            oLayer = createLayer(ts, AcadDoc.Database, "ARMOAP---B-------4--", False)

            ed = AcadDoc.Editor

            ' Only references whose block name matches the wildcard pattern are selected; a
            ' Nothing or empty result skips the loop but still commits.
            ss = getSelectionSet_ByBlockNames(ed, "Arbeitsplatz*", "AP", True, False, "")


            If ss IsNot Nothing Then
                If Not ss.GetObjectIds.Length <= 0 Then
                    ' Objects are opened for write so that the original references can be erased
                    ' later in the loop.
                    oDBObjColl_Sorted = SelectionSet_to_DBObjectCollection(ss, ts, OpenMode.ForWrite)

                    ' Each element is cast to BlockReference; any other object type throws, ends
                    ' the command with False and discards all changes.
                    For Each oEnt As BlockReference In oDBObjColl_Sorted

                        Dim bRingLayer As Boolean = False
                        Dim oApPosition As Autodesk.AutoCAD.Geometry.Point3d = Nothing
                        Dim dApRotation As Double = 0.0

                        ' The exploded pieces provide the position (circle centre) and rotation
                        ' (matching text) that the new block takes over.
                        Dim dblCollExpl As DBObjectCollection = BlockRefExplode(ts, AcadDoc.Database, oEnt)
                        ' The attribute value identifies which exploded text carries the block's
                        ' rotation.
                        Dim sNummer As String = BlockRefGetAttValue(ts, oEnt.AttributeCollection, "arbplnr")

                        ' When several circles or matching texts occur, the last one in the
                        ' collection wins; with no matching text the rotation stays 0.
                        For Each oEntEx As Entity In dblCollExpl
                            'Mittelpunkt Kreis
                            If TypeOf oEntEx Is Circle Then
                                oApPosition = CType(oEntEx, Circle).Center
                                bRingLayer = True
                            ElseIf TypeOf oEntEx Is DBText Then

                                If CType(oEntEx, DBText).TextString = sNummer Then
                                    dApRotation = CType(oEntEx, DBText).Rotation
                                End If

                            End If

                            ' Every exploded piece is erased whatever its type, because it served
                            ' only to read geometry.
                            oEntEx.Erase()
                        Next

                        ' References with no circle among their exploded pieces are left untouched
                        ' and keep their original block.
                        If bRingLayer = True Then

                            Dim oAttRefArbPlNr As AttributeReference = BlockRefGetAttRef(ts, oEnt.AttributeCollection, "arbplnr", OpenMode.ForRead)

                            Dim oIDArtpl As ObjectId

                            ' Uses unit scale and the text's rotation in radians; for example, a
                            ' circle centred at (10,5,0) with text at 1.5708 gives an insertion at
                            ' (10,5,0) turned a quarter turn.
                            oIDArtpl = insertBlockRef("IA_MO_ARBPL", btrModelSpace, oApPosition, dApRotation, New Scale3d(1, 1, 1), oLayer, True, True, AcadDoc.Database, ts)
                            Dim oBRefArbPL As BlockReference = ts.GetObject(oIDArtpl, OpenMode.ForWrite)

                            For Each ARefIDApID As ObjectId In oEnt.AttributeCollection
                                Dim oARefApID As AttributeReference = ts.GetObject(ARefIDApID, OpenMode.ForRead)
                                ' Each tag is copied under the same name onto the new block.
                                BlockRefSetAttValue(ts, oBRefArbPL.AttributeCollection, oARefApID.Tag, oARefApID.TextString, False, False)
                            Next
                            ' Runs after the copy loop, so "Nummer" ends up holding the "arbplnr"
                            ' value even if a tag of that name was copied earlier.
                            BlockRefSetAttValue(ts, oBRefArbPL.AttributeCollection, "Nummer", BlockRefGetAttValue(ts, oEnt.AttributeCollection, "arbplnr"), False, False)
                            ' The new block replaces the original reference.
                            oEnt.Erase()

                        End If
                    Next

                End If
            End If
            ' Reached only if every reference was processed without an exception, so the
            ' replacements are applied all together or not at all.
            ts.Commit()

        Catch ex As Exception
            ' The exception is swallowed; disposing the uncommitted transaction discards every
            ' insert and erase made so far.
            bReturn = False
        Finally
            If Not ts Is Nothing Then
                ts.Dispose()
            End If
            If Not mDocumentLock Is Nothing Then
                mDocumentLock.Dispose()
            End If
        End Try

        Return bReturn

    End Function

End Class


''' <summary>
''' Command that erases each selected reference carrying four or fewer attributes and keeps the
''' others unchanged.
''' </summary>
Public Class AcScriptObjects_VELDALIX_Moebel_Rep
    Inherits CBoxBase

    ''' <summary>
    ''' The German and English branches return different texts, chosen by the "DE" prefix test.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Möbel-Blöcke tauschen"
            Else
                Return "Furniture block replace"
            End If

        End Get
    End Property

    ''' <summary>
    ''' Group name, a line break and the language-specific text make up the description.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf &
                    "Möbel-Blöcke tauschen"

            Else
                Return AcScriptItemGroupName & ": " & vbCrLf &
                    "Furniture block replace"
            End If

        End Get

    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxConstants.CBoxGroupName_BLOCK(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Dim bReturn As Boolean = True

            Return bReturn
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Möbel-Blöcke tauschen"
            Else
                Return "Furniture block replace"
            End If


        End Get
    End Property

    ''' <summary>
    ''' The long description is the language-specific text followed by a CRLF.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim sSTR As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            sSTR = "Möbel-Blöcke tauschen"

            sSTR += vbCrLf
        Else
            sSTR = "Furniture block replace"

            sSTR += vbCrLf
        End If


        Return sSTR


    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*;IXLALIX"

        End Get
    End Property


    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-05-24"
        End Get

    End Property


    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2019-05-24"
        End Get

    End Property

    ''' <summary>
    ''' Path is ignored; the method returns True.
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
    ''' Returns True after a successful commit; any exception returns False and leaves every
    ''' reference in place.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim bReturn As Boolean = True
        Dim btrModelSpace As BlockTableRecord
        Dim oLayer As ObjectId
        Dim ts As Transaction = Nothing
        Dim mDocumentLock As DocumentLock = Nothing
        Dim ed As Editor
        Dim ss As SelectionSet
        Dim oDBObjColl_Sorted As DBObjectCollection

        Try
            ts = AcadDoc.Database.TransactionManager.StartTransaction
            mDocumentLock = AcadDoc.LockDocument

            btrModelSpace = getModelSpace(ts, AcadDoc.Database, OpenMode.ForWrite)

            oLayer = createLayer(ts, AcadDoc.Database, "EINRICHTUNG_TORTERIO", False)

            ed = AcadDoc.Editor

            ' The pattern "*" matches every block name, so the other arguments decide which
            ' references are selected.
            ss = getSelectionSet_ByBlockNames(ed, "*", "EINRICHTUNG", True, False, "")


            If ss IsNot Nothing Then
                If Not ss.GetObjectIds.Length <= 0 Then
                    oDBObjColl_Sorted = SelectionSet_to_DBObjectCollection(ss, ts, OpenMode.ForWrite)

                    For Each oEnt As BlockReference In oDBObjColl_Sorted
                        ' Counts attribute references only; for example, a reference with 4
                        ' attributes, or with none, is erased, while one with 5 is kept.
                        If oEnt.AttributeCollection.Count <= 4 Then
                            oEnt.Erase()
                        End If


                    Next

                End If
            End If
            ' The erasures take effect together here; an earlier exception discards all of them.
            ts.Commit()

        Catch ex As Exception
            bReturn = False
        Finally
            If Not ts Is Nothing Then
                ts.Dispose()
            End If
            If Not mDocumentLock Is Nothing Then
                mDocumentLock.Dispose()
            End If
        End Try

        Return bReturn

    End Function

End Class


''' <summary>
''' Command that adds a "LOCKER_A" and/or "LOCKER_B" reference for each selected reference and
''' leaves the source reference in the drawing.
''' </summary>
Public Class AcScriptObjects_VELDALIX_LockerExpl
    Inherits CBoxBase

    ''' <summary>
    ''' Passed to the selection helper as its second argument to pick the source references.
    ''' </summary>
    Private pLockerLayer As String = "Locker"
    ''' <summary>
    ''' Name of the layer that is created, or looked up, for the new blocks.
    ''' </summary>
    Private pLockerLayerExp As String = "Locker_Exp"

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Lockerblock Explode"
            Else
                Return "Lockerblock Explode"
            End If

        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf &
                    "Lockerblock Explode"

            Else
                Return AcScriptItemGroupName & ": " & vbCrLf &
                    "Lockerblock Explode"
            End If

        End Get

    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxConstants.CBoxGroupName_BLOCK(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Dim bReturn As Boolean = True

            Return bReturn
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Lockerblock Explode"
            Else
                Return "Lockerblock Explode"
            End If


        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim sSTR As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            sSTR = "Lockerblock Explode"

            sSTR += vbCrLf
        Else
            sSTR = "Lockerblock Explode"

            sSTR += vbCrLf
        End If


        Return sSTR


    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*;IXLALIX"

        End Get
    End Property


    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2023-10-02"
        End Get

    End Property


    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2023-10-02"
        End Get

    End Property

    ''' <summary>
    ''' Path is ignored; the method returns True.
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
    ''' Returns True after a successful commit, False when any step throws, in which case no new
    ''' block is kept.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim bReturn As Boolean = True
        Dim btrModelSpace As BlockTableRecord
        Dim oLayer As ObjectId
        Dim ts As Transaction = Nothing
        Dim mDocumentLock As DocumentLock = Nothing
        Dim ed As Editor
        Dim ss As SelectionSet
        Dim oDBObjColl_Sorted As DBObjectCollection

        Try
            ts = AcadDoc.Database.TransactionManager.StartTransaction
            mDocumentLock = AcadDoc.LockDocument

            btrModelSpace = getModelSpace(ts, AcadDoc.Database, OpenMode.ForWrite)

            oLayer = createLayer(ts, AcadDoc.Database, pLockerLayerExp, False)

            ed = AcadDoc.Editor

            ' Uses the same "*" name pattern as the furniture command; which references qualify
            ' depends on pLockerLayer.
            ss = getSelectionSet_ByBlockNames(ed, "*", pLockerLayer, True, False, "")


            If ss IsNot Nothing Then
                If Not ss.GetObjectIds.Length <= 0 Then
                    oDBObjColl_Sorted = SelectionSet_to_DBObjectCollection(ss, ts, OpenMode.ForWrite)

                    ' As in the other commands, a selected object that is not a BlockReference
                    ' ends the whole run with False.
                    For Each oEnt As BlockReference In oDBObjColl_Sorted

                        ' The dynamic property value is added to the reference's own rotation, so
                        ' each new block follows both the insert angle and the dynamic rotation.
                        Dim dDrehwinkel As Double = BlockRefGetDynamicPropValue(oEnt, "Locker drehen")

                        ' A missing tag, as an empty one, gives no block for that side.
                        Dim oAttRefArbPlNrL As AttributeReference = BlockRefGetAttRef(ts, oEnt.AttributeCollection, "A-FACHNR", OpenMode.ForRead)

                        If oAttRefArbPlNrL IsNot Nothing AndAlso Not oAttRefArbPlNrL.TextString = String.Empty Then

                            Dim oIDDummy As ObjectId
                            ' Placed at the attribute's alignment point; for example, a rotation
                            ' of 0.5 plus a property value of 1.0 gives the new block an angle of
                            ' 1.5 radians.
                            oIDDummy = insertBlockRef("LOCKER_A", btrModelSpace, oAttRefArbPlNrL.AlignmentPoint, oEnt.Rotation + dDrehwinkel, New Scale3d(1, 1, 1), oLayer, True, False, AcadDoc.Database, ts)
                            Dim oBrefDummy As BlockReference = ts.GetObject(oIDDummy, OpenMode.ForWrite)

                            ' The side-specific number goes to "FACHNR", while "MC" and "SC" take
                            ' the values shared by both sides of the source reference.
                            BlockRefSetAttValue(ts, oBrefDummy.AttributeCollection, "FACHNR", BlockRefGetAttValue(ts, oEnt.AttributeCollection, "A-FACHNR"), False, False)
                            BlockRefSetAttValue(ts, oBrefDummy.AttributeCollection, "MC", BlockRefGetAttValue(ts, oEnt.AttributeCollection, "AVASYS_MC"), False, False)
                            BlockRefSetAttValue(ts, oBrefDummy.AttributeCollection, "SC", BlockRefGetAttValue(ts, oEnt.AttributeCollection, "AVASYS_SC"), False, False)

                            ' The identifier joins the three values with slashes; for example, MC
                            ' "M1", SC "S2" and number "17" give "M1/S2/17".
                            BlockRefSetAttValue(ts, oBrefDummy.AttributeCollection, "AVASYS_ID", BlockRefGetAttValue(ts, oEnt.AttributeCollection, "AVASYS_MC") & "/" &
                                                                                                  BlockRefGetAttValue(ts, oEnt.AttributeCollection, "AVASYS_SC") & "/" &
                                                                                                  BlockRefGetAttValue(ts, oEnt.AttributeCollection, "A-FACHNR"), False, False)
                        End If

                        Dim oAttRefArbPlNrR As AttributeReference = BlockRefGetAttRef(ts, oEnt.AttributeCollection, "B-FACHNR", OpenMode.ForRead)

                        ' Checked independently of the A side, so one source reference yields
                        ' zero, one or two new blocks.
                        If oAttRefArbPlNrR IsNot Nothing AndAlso Not oAttRefArbPlNrR.TextString = String.Empty Then
                            Dim oIDDummy As ObjectId
                            ' Uses the same insertion rules as the A side, but with the B
                            ' attribute's alignment point and the "LOCKER_B" block.
                            oIDDummy = insertBlockRef("LOCKER_B", btrModelSpace, oAttRefArbPlNrR.AlignmentPoint, oEnt.Rotation + dDrehwinkel, New Scale3d(1, 1, 1), oLayer, True, False, AcadDoc.Database, ts)
                            Dim oBrefDummy As BlockReference = ts.GetObject(oIDDummy, OpenMode.ForWrite)

                            BlockRefSetAttValue(ts, oBrefDummy.AttributeCollection, "FACHNR", BlockRefGetAttValue(ts, oEnt.AttributeCollection, "B-FACHNR"), False, False)
                            BlockRefSetAttValue(ts, oBrefDummy.AttributeCollection, "MC", BlockRefGetAttValue(ts, oEnt.AttributeCollection, "AVASYS_MC"), False, False)
                            BlockRefSetAttValue(ts, oBrefDummy.AttributeCollection, "SC", BlockRefGetAttValue(ts, oEnt.AttributeCollection, "AVASYS_SC"), False, False)

                            ' Same identifier scheme as the A side, ending with the B-side number.
                            BlockRefSetAttValue(ts, oBrefDummy.AttributeCollection, "AVASYS_ID", BlockRefGetAttValue(ts, oEnt.AttributeCollection, "AVASYS_MC") & "/" &
                                                                                                  BlockRefGetAttValue(ts, oEnt.AttributeCollection, "AVASYS_SC") & "/" &
                                                                                                  BlockRefGetAttValue(ts, oEnt.AttributeCollection, "B-FACHNR"), False, False)
                        End If

                    Next

                End If
            End If
            ' Every new block is committed here together; if an exception occurs first, the
            ' inserts from earlier iterations are discarded.
            ts.Commit()

        Catch ex As Exception
            bReturn = False
        Finally
            If Not ts Is Nothing Then
                ts.Dispose()
            End If
            If Not mDocumentLock Is Nothing Then
                mDocumentLock.Dispose()
            End If
        End Try

        Return bReturn

    End Function

End Class

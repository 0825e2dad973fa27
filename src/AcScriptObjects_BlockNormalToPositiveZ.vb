Imports CBox_BASE.CBoxBase
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports System.Linq
Imports System.ComponentModel
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports CBoxToolsCAD

''' <summary>
''' Flips block references whose insertion Z direction points downward so that their ECS Z becomes
''' positive, keeping the insertion point and the attribute positions. The browsable filter
''' properties feed executeFunction, which selects matching inserts by block and layer name. Each
''' candidate then passes through a chain of checks on a single bOK flag before it is edited. All
''' edits run under one document lock and in one transaction that is committed only after every
''' candidate is processed, so a failure anywhere discards the whole batch. The other overrides
''' supply the fixed name, description, group and enabled state.
''' </summary>
<System.Serializable>
Public Class AcScriptObjects_BlockNormalToPositiveZ
    Inherits CBox_BASE.CBoxBase


#Region "fields"
    ''' <summary>
    ''' Default '*' keeps every block name; the setter below restores it whenever a blank value is
    ''' assigned.
    ''' </summary>
    Private pBlockNameFilter As String = "*"
    Private pLayerNameFilter As String = "*"
    ''' <summary>
    ''' executeFunction picks between this flag and pScanLayouts by the name of the owning layout:
    ''' model space inserts are edited only when this is True, paper space inserts only when
    ''' pScanLayouts is True.
    ''' </summary>
    Private pScanModelSpace As Boolean = True
    Private pScanLayouts As Boolean = False
#End Region

#Region "constructor starter sub"

#End Region

#Region "browsable properties"

#End Region

#Region "public properties"
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Blöcke entspiegeln"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Block-Insertions with negative Z-Insertion-Direction will be modified to have a positive ECS-Z Value. Attribute positions are corrected to their current positions." &
                   vbCrLf & "Blöcke mit negativer Einfüge-Z Richtung werden so bearbeitet, dass ECS-Z auf positiv korrigiert wird, Attributspositionen dabei tunlichst erhalten bleiben"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxConstants.CBoxGroupName_BLOCK(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            Return "Revert Insertion-Direction-Z (ECS) to a positive value"
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORLATIA*,TORTERIO_*"
        End Get
    End Property


    <System.ComponentModel.Browsable(True)>
    <DisplayName("Blockname Filter")>
    <Description("Name of blocks to be handled (wildchar * and ? are allowed, list of multiple names allowed, please use semicolon ';' as separator)" & vbCrLf &
                        "Name der zu bearbeitenden Blöcke (Wildchar zulässig, Mehrfachangaben mit ';' (Strichpunkt) getrennt")>
    <Category("Function-Details")>
    Public Property BlockNameFilter As String
        Get
            Return pBlockNameFilter
        End Get
        Set(value As String)
            ' Blank or whitespace-only input falls back to '*', so the filter never becomes empty;
            ' other input is stored trimmed, e.g. ' A*;B? ' becomes 'A*;B?'.
            If value.Trim.Length = 0 Then
                pBlockNameFilter = "*"
            Else
                pBlockNameFilter = value.Trim
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <DisplayName("Layername Filter")>
    <Description("Filter for layers of the block-insertions to be handled (wildchar * and ? are allowed, list of multiple names allowed, please use semicolon ';' as separator)" & vbCrLf &
                        "Layer der zu bearbeitenden Blöcke (Wildchar zulässig, Mehrfachangaben mit ';' (Strichpunkt) getrennt")>
    <Category("Function-Details")>
    Public Property LayerNameFilter As String
        Get
            Return pLayerNameFilter
        End Get
        Set(value As String)
            ' Same rule as BlockNameFilter: a blank value resets to '*', anything else is stored
            ' trimmed.
            If value.Trim.Length = 0 Then
                pLayerNameFilter = "*"
            Else
                pLayerNameFilter = value.Trim
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <DisplayName("Scan Modelspace")>
    <Description("Search for blocks in modelspace.")>
    <Category("Function-Details")>
    Public Property ScanModelSpace As Boolean
        Get
            Return pScanModelSpace
        End Get
        Set(value As Boolean)
            pScanModelSpace = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <DisplayName("Scan Layouts")>
    <Description("Search for Blocks in Layouts")>
    <Category("Function-Details")>
    Public Property ScanLayouts As Boolean
        Get
            Return pScanLayouts
        End Get
        Set(value As Boolean)
            pScanLayouts = value
        End Set
    End Property
#End Region

#Region "initialisation"
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim ret As Boolean = False
        Try
            ret = True
        Catch ex As Exception
        End Try
        Return ret
    End Function
#End Region

#Region "Functions"

    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim ret As Boolean = True
        Dim trans As Transaction = Nothing
        Dim lock As DocumentLock = Nothing
        Dim ed As Editor
        Dim selBlocks As SelectionSet


        Try
            My.Settings.Save()
            ed = AcadDoc.Editor
            ' Both filters are passed as stored; the helper resolves the semicolon lists and
            ' wildcards.
            selBlocks = TORTERIOAcTools.getSelectionSet_ByBlockNames(ed, pBlockNameFilter, pLayerNameFilter, False, False, "")
            ' When nothing matches, no lock and no transaction are taken, so trans stays Nothing
            ' and the commit below is skipped.
            If selBlocks Is Nothing OrElse selBlocks.GetObjectIds.Length = 0 Then
                TORTERIOMessaging.MessageAdd2("No blocks found to update / Keine Blöcke zur Aktualisierung gefunden", Nothing, TORTERIOMessaging.MsgTypes.Default, False, Nothing)
            Else
                lock = AcadDoc.LockDocument()
                trans = AcadDoc.Database.TransactionManager.StartTransaction

                For Each objID As ObjectId In selBlocks.GetObjectIds
                    Dim bOK As Boolean = True
                    ' Cheap checks on the id come first, so erased or non-INSERT ids are dropped
                    ' before anything is opened.
                    If bOK Then bOK = objID.IsValid AndAlso Not objID.IsErased AndAlso objID.ObjectClass.DxfName = "INSERT"
                    Dim BlRef As BlockReference = Nothing
                    If bOK Then
                        BlRef = TryCast(trans.GetObject(objID, OpenMode.ForRead), BlockReference)
                        bOK = BlRef IsNot Nothing
                    End If
                    If bOK Then
                        ' Selects only references whose effective Z direction is negative, the
                        ' product of the Z scale and the Z component of the transform's Z axis.
                        ' Example: Z scale 1 with normal (0,0,-1) gives -1 and is handled; Z scale
                        ' -1 with the same normal gives +1 and is left alone.
                        bOK = BlRef.ScaleFactors.Z * BlRef.BlockTransform.CoordinateSystem3d.Zaxis.Z < 0
                    End If
                    Dim btr As BlockTableRecord = Nothing
                    If bOK Then
                        ' Anonymous, proxy, xref and overlay definitions are excluded, so only
                        ' ordinary named blocks are rewritten.
                        btr = TryCast(trans.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                        bOK = btr IsNot Nothing
                        bOK = bOK And Not btr.IsAnonymous
                        bOK = bOK And Not btr.IsAProxy
                        bOK = bOK And Not btr.IsFromExternalReference
                        bOK = bOK And Not btr.IsFromOverlayReference
                    End If
                    Dim btr_layout As BlockTableRecord = Nothing 'model- or paperspace
                    If bOK Then
                        ' BlockId is the owning space. Only references owned directly by a layout
                        ' block (model or paper space) pass, which excludes references nested
                        ' inside other block definitions.
                        btr_layout = TryCast(trans.GetObject(BlRef.BlockId, OpenMode.ForRead), BlockTableRecord)
                        bOK = btr_layout IsNot Nothing AndAlso btr_layout.IsLayout
                    End If
                    If bOK Then
                        ' A name matching neither pattern keeps bOK True, so such inserts are
                        ' processed whatever the two scan flags say.
                        If btr_layout.Name.ToUpper Like "*MODEL_SPACE" Then
                            bOK = pScanModelSpace
                        ElseIf btr_layout.Name.ToUpper Like "*PAPER_SPACE*" Then
                            bOK = pScanLayouts
                        End If
                    End If
                    If bOK Then
                        ' The reference was opened for read above and is upgraded only after every
                        ' check has passed, so rejected references are never opened for write.
                        BlRef.UpgradeOpen()
                        ' Captured before the matrix change so the insertion point can be put back
                        ' afterwards.
                        Dim ins_pt_before As Point3d = BlRef.Position

                        Dim bMatrix_OK As Boolean = False
                        Try
                            ' ToArray yields the 16 elements row by row. Indices 0 and 1 are the
                            ' first row's X and Y coefficients, 3 is its X translation, and 10 is
                            ' the third diagonal entry. Negating them changes the X mapping and
                            ' the sign of the Z axis's own Z term.
                            Dim M_elems = BlRef.BlockTransform.ToArray
                            M_elems(0) = -M_elems(0)
                            M_elems(1) = -M_elems(1)
                            M_elems(3) = -M_elems(3)
                            M_elems(10) = -M_elems(10)
                            Dim M_new = New Matrix3d(M_elems)
                            BlRef.BlockTransform = M_new
                            bMatrix_OK = True
                        Catch ex As Exception
                            bMatrix_OK = False
                        End Try
                        Dim ins_pt_after As Point3d = BlRef.Position
                        Dim moveInsPt As Matrix3d = Matrix3d.Displacement(ins_pt_after.GetVectorTo(ins_pt_before))
                        ' Rotation is read after the new transform is set. The angle 2·(2π − r)
                        ' equals −2r modulo a full turn; e.g. r = π/6 rotates by −π/3 about the Z
                        ' axis through the current insertion point.
                        Dim rotInsPt As Matrix3d = Matrix3d.Rotation(2 * (Math.PI * 2 - BlRef.Rotation), New Vector3d(0, 0, 1), ins_pt_after)
                        ' In the product, rotInsPt applies first, turning about ins_pt_after so
                        ' that point stays fixed; moveInsPt then shifts it back to ins_pt_before.
                        Dim totalMatrix = moveInsPt * rotInsPt

                        BlRef.TransformBy(totalMatrix)

                        If BlRef.AttributeCollection IsNot Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then 'update attributes also
                            For Each attId As ObjectId In BlRef.AttributeCollection
                                If attId.IsValid AndAlso Not attId.IsErased Then
                                    Dim attRef As AttributeReference = TryCast(trans.GetObject(attId, OpenMode.ForWrite), AttributeReference)
                                    ' Each attribute receives the inverse of totalMatrix, which
                                    ' undoes for that attribute the displacement and rotation just
                                    ' applied to the reference.
                                    If attRef IsNot Nothing Then attRef.TransformBy(totalMatrix.Inverse)
                                End If

                            Next
                        End If

                    End If

                Next
            End If
            ' Reached only when a transaction was started. An exception skips this line, and the
            ' Finally then disposes the uncommitted transaction, which discards all edits.
            If trans IsNot Nothing Then trans.Commit()
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error inserting block(s) / Fehler beim ersetzen von Blöcken", ex, TORTERIOMessaging.MsgTypes.Default, False, Nothing)
            ret = False

        Finally
            If trans IsNot Nothing Then
                trans.Dispose()
                trans = Nothing
            End If
            If lock IsNot Nothing Then
                lock.Dispose()
                lock = Nothing
            End If
        End Try

        Return ret
    End Function
#End Region

#Region "Script Function Parameters"


#End Region

End Class

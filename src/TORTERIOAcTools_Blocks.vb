Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace Global.TORTERIO.TORTERIOAcadConn

    ''' <summary>Inserting, scaling and turning block references.</summary>
    Partial Public Class TORTERIOAcTools

        ''' <summary>A new reference of the block BlockName in the owner's space (Nothing: the document's
        ''' current space); see the other form.</summary>
        Public Shared Function BlockRefInsert(ByVal tr As Transaction, ByVal doc As Document, ByRef owner As BlockTableRecord, ByVal BlockName As String, ByVal InsPt As Point3d, ByVal LayerId As ObjectId, ByVal BlkScale As Scale3d, ByVal Rotation As Double, ByVal WithAttributes As Boolean, Optional ByVal MsgType As MsgTypes = MsgTypes.LogOnly) As ObjectId
            If owner Is Nothing Then owner = tr.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForWrite)
            Return BlockRefInsert(tr, owner, BlockName, InsPt, LayerId, BlkScale, Rotation, WithAttributes, MsgType)
        End Function

        ''' <summary>
        ''' A new reference of the block BlockName, appended to owner at InsPt on LayerId (Null: the
        ''' current layer), with scale and rotation (radians); WithAttributes gives it the attribute
        ''' references of the definition's non-constant attribute definitions. A drawing file name
        ''' (*.dwg) brings that drawing's model space in as the block of the file's name, unless the
        ''' drawing has that block already. An invalid id, with a message of MsgType, on failure.
        ''' </summary>
        Public Shared Function BlockRefInsert(ByVal tr As Transaction, ByVal owner As BlockTableRecord, ByVal BlockName As String, ByVal InsPt As Point3d, ByVal LayerId As ObjectId, ByVal BlkScale As Scale3d, ByVal Rotation As Double, ByVal WithAttributes As Boolean, Optional ByVal MsgType As MsgTypes = MsgTypes.LogOnly) As ObjectId
            Try
                Dim db As Database = owner.Database
                Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                Dim name As String = BlockName
                If BlockName.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase) Then name = IO.Path.GetFileNameWithoutExtension(BlockName)
                If Not bt.Has(name) AndAlso name <> BlockName Then
                    Using src As New Database(False, True)
                        src.ReadDwgFile(BlockName, IO.FileShare.Read, True, "")
                        Dim btr As New BlockTableRecord With {.Name = name}
                        bt.UpgradeOpen()
                        bt.Add(btr)
                        tr.AddNewlyCreatedDBObject(btr, True)
                        Using srcTr As Transaction = src.TransactionManager.StartTransaction
                            Dim ids As ObjectId() = getModelSpace(srcTr, src, OpenMode.ForRead).Cast(Of ObjectId).ToArray
                            src.WblockCloneObjects(New ObjectIdCollection(ids), btr.ObjectId, New IdMapping, DuplicateRecordCloning.Ignore, False)
                        End Using
                    End Using
                End If
                If Not bt.Has(name) Then
                    MessageAdd2("Block '" & BlockName & "' not found.", Nothing, MsgType)
                    Return ObjectId.Null
                End If
                Dim br As New BlockReference(InsPt, bt(name)) With {.ScaleFactors = BlkScale, .Rotation = Rotation}
                br.SetDatabaseDefaults(db)
                If LayerId.IsValid Then br.LayerId = LayerId
                If Not owner.IsWriteEnabled Then owner.UpgradeOpen()
                owner.AppendEntity(br)
                tr.AddNewlyCreatedDBObject(br, True)
                If WithAttributes Then
                    For Each id As ObjectId In CType(tr.GetObject(bt(name), OpenMode.ForRead), BlockTableRecord)
                        Dim def As AttributeDefinition = TryCast(tr.GetObject(id, OpenMode.ForRead), AttributeDefinition)
                        If def Is Nothing OrElse def.Constant Then Continue For
                        Dim att As New AttributeReference
                        att.SetAttributeFromBlock(def, br.BlockTransform)
                        br.AttributeCollection.AppendAttribute(att)
                        tr.AddNewlyCreatedDBObject(att, True)
                    Next
                End If
                Return br.ObjectId
            Catch ex As Exception
                MessageAdd2("Block '" & BlockName & "' can't be inserted.", ex, MsgType)
                Return ObjectId.Null
            End Try
        End Function

        ''' <summary>BlockRefInsert in the other order of arguments; LayerId Nothing: the current layer.
        ''' The last flag is not used here.</summary>
        Public Shared Function insertBlockRef(ByVal BlockName As String, ByVal Space As BlockTableRecord, ByVal Position As Point3d, ByVal Rotation As Double, ByVal Scale As Scale3d, ByVal LayerId As Object, ByVal WithAttributes As Boolean, ByVal Flag As Boolean, ByVal db As Database, ByVal tr As Transaction) As ObjectId
            Return BlockRefInsert(tr, Space, BlockName, Position, If(LayerId, ObjectId.Null), Scale, Rotation, WithAttributes)
        End Function

        ''' <summary>Sets the reference's scale to Scale on every axis; its attributes scale with it.</summary>
        Public Shared Sub BlockRefScale(ByVal tr As Transaction, ByVal BlkRef As BlockReference, ByVal Scale As Double)
            BlockRefScaleCOM(BlkRef, New Scale3d(Scale))
        End Sub

        ''' <summary>Sets the reference's scale factors as the COM object's scale properties do: its
        ''' attributes scale with it.</summary>
        Public Shared Sub BlockRefScaleCOM(ByVal BlkRef As BlockReference, ByVal ScaleFactors As Scale3d)
            Dim before As Matrix3d = BlkRef.BlockTransform
            BlkRef.ScaleFactors = ScaleFactors
            moveAttributes(BlkRef, before)
        End Sub

        ''' <summary>Turns the reference to Rotation (radians) about its insertion point; its attributes
        ''' turn with it.</summary>
        Public Shared Sub BlockRefRotation(ByVal tr As Transaction, ByVal BlkRef As BlockReference, ByVal Rotation As Double)
            Dim before As Matrix3d = BlkRef.BlockTransform
            BlkRef.Rotation = Rotation
            moveAttributes(BlkRef, before)
        End Sub

        ''' <summary>Moves the attributes as the reference moved since its transform was before.</summary>
        Private Shared Sub moveAttributes(ByVal BlkRef As BlockReference, ByVal before As Matrix3d)
            Dim m As Matrix3d = BlkRef.BlockTransform * before.Inverse
            For Each id As ObjectId In BlkRef.AttributeCollection
                CType(id.GetObject(OpenMode.ForWrite), Entity).TransformBy(m)
            Next
        End Sub

        ''' <summary>The value of the reference's dynamic property of that name; Nothing when it has none.</summary>
        Public Shared Function BlockRefGetDynamicPropValue(ByVal BlkRef As BlockReference, ByVal PropName As String) As Object
            For Each prop As DynamicBlockReferenceProperty In BlkRef.DynamicBlockReferencePropertyCollection
                If prop.PropertyName = PropName Then Return prop.Value
            Next
            Return Nothing
        End Function

        ''' <summary>Sets the reference's dynamic property of that name (Nothing leaves it); False when
        ''' it has none or refuses the value, with a message when ShowError.</summary>
        Public Shared Function BlockRefSetDynamicPropValue(ByVal BlkRef As BlockReference, ByVal PropName As String, ByVal Value As Object, ByVal ShowError As Boolean) As Boolean
            Try
                For Each prop As DynamicBlockReferenceProperty In BlkRef.DynamicBlockReferencePropertyCollection
                    If prop.PropertyName = PropName Then
                        If Value IsNot Nothing Then prop.Value = Value
                        Return Value IsNot Nothing
                    End If
                Next
            Catch ex As Exception
                If ShowError Then MessageAdd2("Dynamic property '" & PropName & "' can't be set.", ex)
            End Try
            Return False
        End Function

        ''' <summary>The point a text is placed by: its position when left-aligned, else its alignment point.</summary>
        Public Shared Function getTextPositionPoint2(ByVal txt As DBText) As Point3d
            Return If(txt.IsDefaultAlignment, txt.Position, txt.AlignmentPoint)
        End Function

        Public Shared Function getTextPositionPoint(ByVal txt As DBText) As Point3d
            Return getTextPositionPoint2(txt)
        End Function

    End Class

    ''' <summary>Picks that AutoCAD's selection functions give.</summary>
    Public Class TORTERIOAcSelect
        ''' <summary>The newest entity of the drawing's layouts (AutoCAD's "last").</summary>
        Public Shared Function getEntLast() As ObjectId
            Return Autodesk.AutoCAD.Internal.Utils.EntLast
        End Function
    End Class

    Public Class TORTERIOAcJig

        ''' <summary>
        ''' Drags the added entities from a base point to the point the user shows, then, when asked
        ''' for, turns them about that point by the angle and scales them by the factor the user gives
        ''' (Enter keeps 0 and 1). Jig is False when the user cancels; transformEntities applies it.
        ''' </summary>
        Public Class MovRotScaleJig
            Inherits DrawJig
            Private ReadOnly pBasePoint As Point3d
            Private ReadOnly pRotationRequest, pScaleRequest As Boolean
            Private ReadOnly pEntities As New List(Of Entity)
            Private pPosition As Point3d
            Private pRotation As Double = 0
            Private pScale As Double = 1
            Private pStep As Integer

            Public Sub New(ByVal BasePoint As Point3d, ByVal RotationRequest As Boolean, ByVal ScaleRequest As Boolean)
                pBasePoint = BasePoint : pPosition = BasePoint
                pRotationRequest = RotationRequest : pScaleRequest = ScaleRequest
            End Sub

            Public Sub addEntity(ByVal ent As Entity)
                pEntities.Add(ent)
            End Sub

            ''' <summary>From the base point to the point, angle and scale shown.</summary>
            Public ReadOnly Property Transform As Matrix3d
                Get
                    Return Matrix3d.Displacement(pPosition - pBasePoint) * Matrix3d.Rotation(pRotation, Vector3d.ZAxis, pBasePoint) * Matrix3d.Scaling(pScale, pBasePoint)
                End Get
            End Property

            Public Function Jig() As Boolean
                Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
                pStep = 0
                If ed.Drag(Me).Status <> PromptStatus.OK Then Return False
                pStep = 1
                If pRotationRequest AndAlso ed.Drag(Me).Status = PromptStatus.Cancel Then Return False
                pStep = 2
                If pScaleRequest AndAlso ed.Drag(Me).Status = PromptStatus.Cancel Then Return False
                Return True
            End Function

            Public Sub transformEntities()
                For Each ent As Entity In pEntities
                    ent.TransformBy(Transform)
                Next
            End Sub

            Protected Overrides Function Sampler(ByVal prompts As JigPrompts) As SamplerStatus
                Select Case pStep
                    Case 0
                        Dim res As PromptPointResult = prompts.AcquirePoint(New JigPromptPointOptions(vbLf & "Insertion point: "))
                        If res.Status <> PromptStatus.OK Then Return SamplerStatus.Cancel
                        pPosition = res.Value
                    Case 1
                        Dim res As PromptDoubleResult = prompts.AcquireAngle(New JigPromptAngleOptions(vbLf & "Rotation angle <0>: ") With {.BasePoint = pPosition, .UseBasePoint = True, .UserInputControls = UserInputControls.NullResponseAccepted})
                        If res.Status = PromptStatus.Cancel Then Return SamplerStatus.Cancel
                        If res.Status = PromptStatus.OK Then pRotation = res.Value
                    Case Else
                        Dim res As PromptDoubleResult = prompts.AcquireDistance(New JigPromptDistanceOptions(vbLf & "Scale factor <1>: ") With {.BasePoint = pPosition, .UseBasePoint = True, .UserInputControls = UserInputControls.NullResponseAccepted Or UserInputControls.NoZeroResponseAccepted})
                        If res.Status = PromptStatus.Cancel Then Return SamplerStatus.Cancel
                        If res.Status = PromptStatus.OK Then pScale = res.Value
                End Select
                Return SamplerStatus.OK
            End Function

            Protected Overrides Function WorldDraw(ByVal draw As WorldDraw) As Boolean
                Dim t As Matrix3d = Transform
                For Each ent As Entity In pEntities
                    draw.Geometry.Draw(ent.GetTransformedCopy(t))
                Next
                Return True
            End Function
        End Class

    End Class

End Namespace

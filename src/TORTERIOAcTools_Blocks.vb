Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Global.TORTERIO.TORTERIOAcadConn

    ''' <summary>Block definitions, block references and their attributes.</summary>
    Partial Public Class TORTERIOAcTools

        ''' <summary>The objects of the ids, opened in the transaction; empty for Nothing.</summary>
        Public Shared Function DBObjectIDCollection_to_DBObjectCollection(ByVal ids As ObjectIdCollection, ByVal tr As Transaction, Optional ByVal mode As OpenMode = OpenMode.ForRead) As DBObjectCollection
            Dim objs As New DBObjectCollection
            If ids IsNot Nothing Then
                For Each id As ObjectId In ids
                    objs.Add(tr.GetObject(id, mode))
                Next
            End If
            Return objs
        End Function

        ''' <summary>The block definition of that name, or Nothing when the drawing has none.</summary>
        Public Shared Function getBlockDef(ByVal tr As Transaction, ByVal db As Database, ByVal BlockName As String, ByVal mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            If Not bt.Has(BlockName) Then Return Nothing
            Return tr.GetObject(bt(BlockName), mode)
        End Function

        ''' <summary>The attribute with that tag of the block reference BlkRefId.</summary>
        Public Shared Function BlockRefGetAttRef(ByVal tr As Transaction, ByVal BlkRefId As ObjectId, ByVal Tag As String, Optional ByVal mode As OpenMode = OpenMode.ForRead) As AttributeReference
            Return BlockRefGetAttRef(tr, CType(tr.GetObject(BlkRefId, OpenMode.ForRead), BlockReference).AttributeCollection, Tag, mode)
        End Function

        ''' <summary>
        ''' Inserts the block BlockName into Space at Position with Rotation and Scale, on the layer LayerId
        ''' (Nothing: the current layer); WithAttributes gives it the attribute references of the
        ''' definition's non-constant attribute definitions. The last flag is not used here. Null when the
        ''' drawing has no such block.
        ''' </summary>
        Public Shared Function insertBlockRef(ByVal BlockName As String, ByVal Space As BlockTableRecord, ByVal Position As Point3d, ByVal Rotation As Double, ByVal Scale As Scale3d, ByVal LayerId As Object, ByVal WithAttributes As Boolean, ByVal Flag As Boolean, ByVal db As Database, ByVal tr As Transaction) As ObjectId
            Dim def = getBlockDef(tr, db, BlockName, OpenMode.ForRead)
            If def Is Nothing Then Return ObjectId.Null
            Dim ref As New BlockReference(Position, def.ObjectId) With {.Rotation = Rotation, .ScaleFactors = Scale}
            ref.SetDatabaseDefaults(db)
            If LayerId IsNot Nothing AndAlso Not CType(LayerId, ObjectId).IsNull Then ref.LayerId = LayerId
            If Not Space.IsWriteEnabled Then Space.UpgradeOpen()
            Dim id = Space.AppendEntity(ref)
            tr.AddNewlyCreatedDBObject(ref, True)
            If WithAttributes Then
                For Each defId As ObjectId In def
                    Dim attDef = TryCast(tr.GetObject(defId, OpenMode.ForRead), AttributeDefinition)
                    If attDef Is Nothing OrElse attDef.Constant Then Continue For
                    Dim att As New AttributeReference
                    att.SetAttributeFromBlock(attDef, ref.BlockTransform)
                    ref.AttributeCollection.AppendAttribute(att)
                    tr.AddNewlyCreatedDBObject(att, True)
                Next
            End If
            Return id
        End Function

        ''' <summary>The point the text is placed by: its position when left/baseline justified, else its
        ''' alignment point.</summary>
        Public Shared Function getTextPositionPoint(ByVal Text As DBText) As Point3d
            Return If(Text.IsDefaultAlignment, Text.Position, Text.AlignmentPoint)
        End Function

    End Class

End Namespace

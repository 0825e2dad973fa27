Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Global.TORTERIO.TORTERIOAcadConn

    ''' <summary>Attributes, block definitions and explode of block references.</summary>
    Partial Public Class TORTERIOAcTools

        ''' <summary>The first live attribute of the collection whose tag is Tag (any case), opened in
        ''' Mode; Nothing when there is none.</summary>
        Public Shared Function BlockRefGetAttRef(ByVal tr As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String, Optional ByVal Mode As OpenMode = OpenMode.ForRead) As AttributeReference
            For Each id As ObjectId In AttColl
                Dim att As AttributeReference = tr.GetObject(id, OpenMode.ForRead)
                If att.Tag.Equals(Tag, StringComparison.OrdinalIgnoreCase) Then Return tr.GetObject(id, Mode)
            Next
            Return Nothing
        End Function

        ''' <summary>The attribute with that tag of the block reference BlkRefId.</summary>
        Public Shared Function BlockRefGetAttRef(ByVal tr As Transaction, ByVal BlkRefId As ObjectId, ByVal Tag As String, Optional ByVal Mode As OpenMode = OpenMode.ForRead) As AttributeReference
            Return BlockRefGetAttRef(tr, CType(tr.GetObject(BlkRefId, OpenMode.ForRead), BlockReference).AttributeCollection, Tag, Mode)
        End Function

        ''' <summary>The text of the attribute Tag; "" when the block has none.</summary>
        Public Shared Function BlockRefGetAttValue(ByVal tr As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String) As String
            Dim att As AttributeReference = BlockRefGetAttRef(tr, AttColl, Tag)
            Return If(att Is Nothing, "", att.TextString)
        End Function

        ''' <summary>Sets the text of the attribute Tag; False when the block has none. The callers pass
        ''' two flags that none of them shows the meaning of; they change nothing here.</summary>
        Public Shared Function BlockRefSetAttValue(ByVal tr As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String, ByVal Value As String, Optional ByVal Flag1 As Boolean = False, Optional ByVal Flag2 As Boolean = False) As Boolean
            Dim att As AttributeReference = BlockRefGetAttRef(tr, AttColl, Tag, OpenMode.ForWrite)
            If att Is Nothing Then Return False
            att.TextString = Value
            Return True
        End Function

        ''' <summary>The block definition of the reference opened in Mode; with Dynamic, a dynamic
        ''' reference's own block rather than its anonymous copy.</summary>
        Public Shared Function getBlockDef(ByVal tr As Transaction, ByVal BlkRef As BlockReference, ByVal Mode As OpenMode, ByVal Dynamic As Boolean) As BlockTableRecord
            Return tr.GetObject(If(Dynamic, BlkRef.DynamicBlockTableRecord, BlkRef.BlockTableRecord), Mode)
        End Function

        ''' <summary>The block definition of that name, or Nothing when the drawing has none.</summary>
        Public Shared Function getBlockDef(ByVal tr As Transaction, ByVal db As Database, ByVal BlockName As String, ByVal Mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            If Not bt.Has(BlockName) Then Return Nothing
            Return tr.GetObject(bt(BlockName), Mode)
        End Function

        ''' <summary>Puts the text's justification point at Pt: the position of a left-aligned text,
        ''' else its alignment point.</summary>
        Public Shared Sub setPositionPoint(ByVal Txt As DBText, ByVal Pt As Point3d)
            If Txt.Justify = AttachmentPoint.BaseLeft Then Txt.Position = Pt Else Txt.AlignmentPoint = Pt
        End Sub

        ''' <summary>Explodes the reference: the pieces in world coordinates, added to the space or block
        ''' that holds the reference (the caller erases them when they are only needed for a while).</summary>
        Public Shared Function BlockRefExplode(ByVal tr As Transaction, ByVal db As Database, ByVal BlkRef As BlockReference) As DBObjectCollection
            Dim pieces As New DBObjectCollection
            BlkRef.Explode(pieces)
            Dim owner As BlockTableRecord = tr.GetObject(BlkRef.OwnerId, OpenMode.ForWrite)
            For Each ent As Entity In pieces
                owner.AppendEntity(ent)
                tr.AddNewlyCreatedDBObject(ent, True)
            Next
            Return pieces
        End Function

    End Class

End Namespace

' Moves the base point of one block definition to a point the user picks, without visibly shifting
' any insertion. executeFunction asks for a block reference and a point, then converts the picked
' point into the definition's coordinates using that reference's position, rotation and X scale.
' It shifts every entity of the definition so that point becomes its origin. It then moves each
' direct reference of the definition by the same offset, expressed in that reference's rotation
' and scale. Everything runs in one transaction that commits only when both inputs were given.
Imports System
Imports System.ComponentModel
Imports Autodesk
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput

Imports System.Windows.Forms

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOMiscTypes.TORTERIOMiscTypes
Imports TORTERIO.TORTERIOTools
<Serializable()> _
Public Class AcScriptObjects_ChgBlockBase
    Inherits CBoxBase

#Region "CBoxBase / Interface IAcScriptItem"
    ''' <summary>
    ''' German text when the language code starts with DE in any letter case, English otherwise.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Blöcke Basispunkt einstellen (manuell)"
            Else
                Return "Blocks redefine basepoint (manually)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf _
                   & "Blockdefinition Basispunkt neu definieren, alle Blockreferenzen entsprechend korrigieren."
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf _
                    & "Block-definition redefine basepoint and correct all block-references according to the new basepoint."
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCK(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Blöcke Basispunkt einstellen (manuell)"
            Else
                Return "Blocks redefine basepoint (manually)"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim cntStr As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            cntStr = "Diese Funktion lässt den Anwender den Basispunkt für eine Blockdefinition neu einstellen."
            cntStr &= vbCrLf
            cntStr &= vbCrLf & "Dazu wird ein Block manuell ausgewählt, nachfolgend wird der neue Einfügepunkt gezeigt."
            cntStr &= vbCrLf & "Dieses Modul ändert die Blockdefinition, transformiert nachfolgend alle Blockreferenzen zurecht, Attributspositionen werden entsprechend angepasst."
        Else
            cntStr = "This function lets the user redefine the basepoint for a blockdefinition."
            cntStr &= vbCrLf
            cntStr &= vbCrLf & "One block has to be selected, then the basepoint will be shown."
            cntStr &= vbCrLf & "This module modifys the block-definition and the re-transforms all block-references and corrects the attribute positions."
        End If
        Return cntStr
    End Function

    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2019-01-13"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            ' 2017-02-04
            ' 2017-02-28 access to CBoxToolsCAD Point/Vector-Helper functions
            ' 2019-03-12 showing message if no point given... AcSendMessage
            Return "2020-02-27"
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"

    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    ''' <summary>
    ''' Always returns True; the Try holds only an assignment.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bRet As Boolean = False
        Try
            bRet = True
        Catch ex As System.Exception
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Returns False when the user gives no block or no point, or when an exception is caught
    ''' before the commit; in those cases the transaction is disposed uncommitted and the drawing is
    ''' unchanged.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim RetVal As Boolean = True
        ' ValuesOK gates each later step, so a cancelled prompt skips all geometry work without
        ' leaving the Try.
        Dim ValuesOK As Boolean = True

        Dim TrAct As Transaction = Nothing
        Dim AcDocLock As DocumentLock = Nothing

        Try
            AcDocLock = AcadDoc.LockDocument()
            TrAct = AcadDoc.Database.TransactionManager.StartTransaction()

            Dim myBlk2Change As BlockReference = Nothing
            Dim WishedInsPt As Point3d
            If ValuesOK Then
                Dim strMsg As String = "Select block: "
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    strMsg = "Block wählen: "
                Else
                    strMsg = "Select block: "
                End If

                ' Only objects of class AcDbBlockReference are accepted, and the result is opened
                ' for read.
                Dim tmpObj As DBObject = selectSingle_byGeomName(TrAct, AcadDoc, strMsg, "AcDbBlockReference", OpenMode.ForRead, True)
                If Not tmpObj Is Nothing Then
                    myBlk2Change = tmpObj
                Else
                    ValuesOK = False
                    RetVal = False

                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        AcSendMessage("Kein Block gewählt.", True, False, True)
                    Else
                        AcSendMessage("No block selected.", True, False, True)
                    End If
                End If
            End If

            If ValuesOK Then
                Dim strMsg As String = "Show new basepoint: "
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    strMsg = "Neuen Basispunkt angeben: "
                Else
                    strMsg = "Show new basepoint: "
                End If

                ' getPoint reports failure through its return value and delivers the point through
                ' its ByRef argument.
                If Not getPoint(AcadDoc.Editor, strMsg, WishedInsPt) Then
                    ValuesOK = False
                    RetVal = False

                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        AcSendMessage("Kein Punkt angegeben.", True, False, True)
                    Else
                        AcSendMessage("No point defined.", True, False, True)
                    End If
                End If
            End If

            ' ######################################################
            ' hier geht es richtig los.. ###########################################################
            Dim tmpV1 As New Vector3d
            Dim tmpV2 As New Vector3d
            Dim NewBlockRefs As New ObjectIdCollection

            If ValuesOK Then
                ' The vector from the picked point to the insertion point is rotated back by the
                ' reference's rotation about its normal, then divided by the X scale, which
                ' expresses it in the definition's unscaled axes. For example, with the reference
                ' at (10,0,0), rotation 0, scale 2 and a pick at (14,0,0), tmpV1 is (-4,0,0) and
                ' tmpV2 is (-2,0,0).
                tmpV1 = (myBlk2Change.Position - WishedInsPt).RotateBy(-1 * myBlk2Change.Rotation, myBlk2Change.Normal)
                tmpV2 = tmpV1 / myBlk2Change.ScaleFactors.X

                ' Subtracting the old origin gives minus the picked point in definition
                ' coordinates, so this displacement carries that point to (0,0,0). With origin
                ' (0,0,0) in the example, the shift is (-2,0,0), and definition point (2,0,0),
                ' drawn at (14,0,0), becomes the new base.
                Dim myTr As Matrix3d = Matrix3d.Displacement(tmpV2 - CType(TrAct.GetObject(myBlk2Change.BlockTableRecord, OpenMode.ForRead), BlockTableRecord).Origin.GetAsVector)

                ' Blockdefinition holen, suchen aller vorhandenen Referenzen zur Veränderungsbasis, diese 
                ' berichtigen
                Dim oBlkDef As BlockTableRecord = TrAct.GetObject(myBlk2Change.BlockTableRecord, OpenMode.ForWrite)
                ' referenzen holen
                NewBlockRefs = oBlkDef.GetBlockReferenceIds(True, True)
                ' Blockdefinition umrechnen

                Dim myID As ObjectId
                ' Every entity of the definition is opened for write and moved. The reference IDs
                ' were gathered beforehand with directOnly True, so only references inserting this
                ' block directly are corrected.
                For Each myID In oBlkDef
                    Dim ent As Entity = TrAct.GetObject(myID, OpenMode.ForWrite)
                    ent.TransformBy(myTr)
                Next
                ' After the shift the picked point sits at (0,0,0), so the origin is reset to
                ' match.
                oBlkDef.Origin = Point3d.Origin
            End If

            ' inserts korrigieren
            If ValuesOK Then
                ' Each reference, including the picked one, moves by the same definition offset in
                ' its own rotation and X scale, so its drawn geometry stays put. In the example,
                ' (10,0,0) minus (-2,0,0)*2 gives (14,0,0), and definition point d is drawn at 14
                ' + 2(d-2) = 10 + 2d, as before.
                For Each oTmpID1 As ObjectId In NewBlockRefs
                    Dim tmpBlk As BlockReference = TrAct.GetObject(oTmpID1, OpenMode.ForWrite)
                    ' die Differenz zwischen neuer transformation und alter Blockreferenz sollte innerhalb der Blockdefinition "draussengeblieben"
                    ' sein, d.H. die "übriggebliebene" Position vom Blockrefs abzüglich (transformierte, relative position durch Rotation und Scale)
                    ' muss die Ziehung ergeben.. (TranslationUnten subtrahieren, transformation nach oben stellen
                    tmpBlk.Position = tmpBlk.Position - tmpV2.RotateBy(tmpBlk.Rotation, tmpBlk.Normal) * tmpBlk.ScaleFactors.X
                Next
            End If

            ' Without a commit, disposing the transaction in Finally discards every change made
            ' above.
            If ValuesOK Then
                TrAct.Commit()
            End If
        Catch ex As System.Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error inserting block(s) / Fehler beim ersetzen von Blöcken", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            RetVal = False
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
            If Not AcDocLock Is Nothing Then
                AcDocLock.Dispose()
                AcDocLock = Nothing
            End If
        End Try
        Return RetVal
    End Function

#End Region

End Class

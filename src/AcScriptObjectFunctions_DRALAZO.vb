' Two host commands that edit block attributes and block layout in the active AutoCAD drawing.
' Each derives from CBoxBase: its overridden properties supply names, descriptions, group, enable
' flag and a company filter, and executeFunction does the work. The first converts room ID
' attributes from an underscore form into a padded dashed form, then builds door IDs from each
' door label's room reference. The second explodes every top-level block reference in model space
' and copies nested references on the label layer into model space. Both lock the document, use
' one transaction, commit only if no exception was thrown, and return False after logging an
' error.
Imports System.ComponentModel
Imports TORTERIO.TORTERIOTools

#Region "#### AcScriptObject  ###########################################################"
''' <summary>
''' Command that rewrites room and door ID attributes; its metadata properties return the same text
''' whether or not the language code starts with DE.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_DRALAZO_Tools
   Inherits CBoxBase

   Public Overrides ReadOnly Property AcScriptItemName As String
      Get
         If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Return "DRALAZO RaumID"
         Else
            Return "DRALAZO RaumID"
         End If
      End Get
   End Property
   '
   Public Overrides ReadOnly Property AcScriptItemDescription As String
      Get
         If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Return AcScriptItemGroupName & ": " & vbCrLf & "BIG Raum ID generieren"
         Else
            Return AcScriptItemGroupName & ": " & vbCrLf & "BIG Raum ID generieren"
         End If
      End Get
   End Property
   '
   Public Overrides ReadOnly Property AcScriptItemGroupName As String
      Get
         ' Group name comes from a shared constants table indexed by the numeric language code, so
         ' both classes in this file land in the same group.
         Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
      End Get
   End Property
   '
   Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
      Get
         Return True
      End Get
   End Property
   '
   Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
      Get
         If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Return "DRALAZO Raum ID generieren"
         Else
            Return "DRALAZO Raum ID generieren"
         End If
      End Get
   End Property
   '
   Public Overrides Function AcScriptItemDescriptionsLong() As String
      ' The long description is the display text followed by one newline.
      Dim functiondescription As String = ""
      If LanguageCodeShort.ToUpper.StartsWith("DE") Then
         functiondescription = "DRALAZO Raum ID generieren"
         functiondescription = functiondescription & vbNewLine
      Else
         functiondescription = "DRALAZO Raum ID generieren"
         functiondescription = functiondescription & vbNewLine
      End If
      Return functiondescription
   End Function
   '
   Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
      Get
         ' Returns a comma-separated list with a wildcard entry; how entries are matched is
         ' decided by the caller of this property.
         Return "TORTERIO_*,PRILAVEX"
      End Get
   End Property
   '
   Public Overrides ReadOnly Property DateFunctionIntroduction As String
      Get
         Return "2020-08-25"
      End Get
   End Property
   '
   Public Overrides ReadOnly Property DateFunctionLastUpdate As String
      Get
         Return "2020-08-25"
      End Get
   End Property
   '
   Private pBlockName As String = ""
   ''' <summary>
   ''' The attributes decide how the property grid shows this value; the editor opens a DWG file
   ''' picker.
   ''' </summary>
   <Browsable(True),
 DisplayName("Blockname"),
 Description("Name of the block to insert, if it's a dwg-file then full path (incl. folder & extension)" & vbNewLine &
                "Blockname des einzufügenden Blocks, wenn eine DWG-Datei einzufügen ist, dann bitte vollständingen Dateinamen angeben (incl. Verzeichnis & Extension)."),
 Category("Function-Details"),
 Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_DWG_OPEN), GetType(System.Drawing.Design.UITypeEditor))>
   Public Property BlockName() As String
      Get
         Return pBlockName
      End Get
      Set(ByVal Value As String)
         pBlockName = Value
      End Set
   End Property
   Private pLayer As String = ""
   ''' <summary>
   ''' Layer value for the property grid; the setter validates before storing.
   ''' </summary>
   <Browsable(True),
DisplayName("Layername"),
 Description("Layer to insert block to (if empty the current layer will be used). " & vbNewLine &
                "Layer auf welchem der Block einzufügen wäre (wenn leer, dann wird der aktuelle Layer verwendet)."),
 Category("Function-Details"),
 Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
   Public Property DestBlkLayer() As String
      Get
         Return pLayer
      End Get
      Set(ByVal value As String)
         ' Null or empty clears the layer. Otherwise the value is trimmed and stored unless it
         ' contains a disallowed character, in which case a message is shown and the previous
         ' value stays. "  A1 " is stored as "A1", and "   " trims to "" and is stored as empty.
         If String.IsNullOrEmpty(value) = True Then
            pLayer = ""
         ElseIf value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
               MsgBox("Layername enthält ungültige Zeichen (unzulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
            Else
               MsgBox("Layername contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
            End If
         Else
            pLayer = value.Trim
         End If
      End Set
   End Property
   Private pRotation As Double = 0.0
   ''' <summary>
   ''' Rotation is stored as given, with no range check or unit conversion.
   ''' </summary>
   <Browsable(True),
    DisplayName("Rotation"),
    Description("Rotation to be used (base = 90°)." & vbNewLine &
                "Drehung für die Einfügung (basierend auf 90°)."),
    Category("Function-Details"),
    DefaultValue(0)>
   Public Property Rotation() As Double
      Get
         Return pRotation
      End Get
      Set(ByVal Value As Double)
         pRotation = Value
      End Set
   End Property
   Private pScale As Double = 1.0
   <Browsable(True),
    DisplayName("Scale"),
    Description("Scaling to be used." & vbNewLine &
                "Skalierung für die Einfügung."),
    Category("Function-Details"),
    DefaultValue(1)>
   Public Property Scale() As Double
      Get
         Return pScale
      End Get
      Set(ByVal Value As Double)
         ' Zero and negative scales are refused with a message and the old value is kept: setting
         ' -2 leaves 1.0.
         If Value <= 0.0 Then
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
               MsgBox("Wert 'Scale' muss > 0.0 sein.")
            Else
               MsgBox("Value for 'Scale' has to be > 0.0.")
            End If
         Else
            pScale = Value
         End If
      End Set
   End Property
   Private pInsX As Double = 0.0
   ''' <summary>
   ''' The insertion point coordinates are stored as given, with no validation.
   ''' </summary>
   <Browsable(True),
    DisplayName("InsPnt-X"),
    Description("Insertion point - X." & vbNewLine &
                "Einfügepunkt - X."),
    Category("Function-Details")>
   Public Property InsX() As Double
      Get
         Return pInsX
      End Get
      Set(ByVal Value As Double)
         pInsX = Value
      End Set
   End Property
   Private pInsY As Double = 0.0
   <Browsable(True),
    DisplayName("InsPnt-Y"),
    Description("Insertion point - Y." & vbNewLine &
                "Einfügepunkt - Y."),
    Category("Function-Details")>
   Public Property InsY() As Double
      Get
         Return pInsY
      End Get
      Set(ByVal Value As Double)
         pInsY = Value
      End Set
   End Property
   Private pInsZ As Double = 0.0
   <Browsable(True),
    DisplayName("InsPnt-Z"),
    Description("Insertion point - Z." & vbNewLine &
                "Einfügepunkt - Z."),
    Category("Function-Details")>
   Public Property InsZ() As Double
      Get
         Return pInsZ
      End Get
      Set(ByVal Value As Double)
         pInsZ = Value
      End Set
   End Property
   '
   '
   Public Overrides Function initAssembly(Path As String) As Boolean
      ' Nothing inside the Try can throw, so this always returns True.
      Dim bOK As Boolean = False
      Try
         bOK = True
      Catch ex As Exception
         Debug.Print("")
      End Try
      Return bOK
   End Function
   '
   Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
      ' bOK starts True and only the Catch sets it False, so the later checks of it always pass
      ' inside the Try.
      Dim bOK As Boolean = True
      '
      If bOK = True Then
         Dim actrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
         Dim doclock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
         Try
            '-----------------------------------------------------------------------------
            doclock = AcadDoc.LockDocument  'lock the document
            actrans = AcadDoc.Database.TransactionManager.StartTransaction()
            '--------------------------------------------------------------------------------
            Dim AcBlkTblRec As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord
            AcBlkTblRec = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(actrans, AcadDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
            '
            Dim idColl_ROOM As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = Nothing
            ' Room blocks are picked through the helper by dynamic block name together with the
            ' P_HB_RA_EINF_B name. A Nothing or empty result skips the room pass.
            idColl_ROOM = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, actrans, "HB_RA_RAUMBLOCK", "P_HB_RA_EINF_B", True, False, "")
            If idColl_ROOM IsNot Nothing AndAlso idColl_ROOM.Count > 0 Then
               ' The references are opened for write because their attributes are rewritten below.
               Dim dboColl As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection = TORTERIOAcadConn.TORTERIOAcTools.DBObjectIDCollection_to_DBObjectCollection(idColl_ROOM, actrans, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
               ' Each item is cast to BlockReference. Any other object type throws, the Catch runs
               ' and nothing is committed.
               For Each blkref As Autodesk.AutoCAD.DatabaseServices.BlockReference In dboColl
                  Dim sOld As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(actrans, blkref.AttributeCollection, "RAUM_ID")
                  ' Only IDs with an underscore are converted. The new ID uses dashes and has no
                  ' underscore, so a second run leaves converted rooms alone.
                  If sOld.Contains("_") Then
                     ' raumnummer schon vergeben? (sollte nicht sein, aber sollten wir zuerst abfragen)
                     Dim sOld_CheckLaufnummer As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(actrans, blkref.AttributeCollection, "TUERSCHILDNUMMER")
                     ' A filled TUERSCHILDNUMMER stops the whole room loop, not just this block.
                     ' Rooms already converted in this run stay changed and the door pass still
                     ' runs, because bOK remains True and the transaction is committed.
                     If sOld_CheckLaufnummer.Trim <> String.Empty Then
                        MsgBox("Tuerschildnummer schon ausgefüllt(" & sOld_CheckLaufnummer & ")")
                        Exit For
                     End If
                     ' default temporär auf einen Wert 'laufnummer':' Raumnummer' setzen
                     TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(actrans, blkref.AttributeCollection, "TUERSCHILDNUMMER", sOld, False, False)
                     ' neue raumID zusammenstellen
                     Dim neueRaumID As String = "000PRILAVEX-" & Right("000" & sOld.Split("_".ToCharArray)(0), 3) & "-" & Right("000" & sOld.Split("_".ToCharArray)(1), 3) & "-000-" & Right("000" & sOld.Split("_".ToCharArray)(2), 3)
                     ' The ID needs at least three underscore parts. With fewer, Split throws, the
                     ' catch runs and nothing is committed. Each part is left-padded or cut to its
                     ' last three characters: "12_3_45" becomes "000PRILAVEX-012-003-000-045", and
                     ' a part "1234" becomes "234". Parts past the third are dropped.
                     TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(actrans, blkref.AttributeCollection, "RAUM_ID", neueRaumID, False, False)
                  End If
               Next
            End If
            '
            Dim idColl_DOOR As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = Nothing
            ' Door labels are picked the same way, by HB_OT_D_LABEL_N together with
            ' P_HB_OT_LABL_B.
            idColl_DOOR = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, actrans, "HB_OT_D_LABEL_N", "P_HB_OT_LABL_B", True, False, "")
            If idColl_DOOR IsNot Nothing AndAlso idColl_DOOR.Count > 0 Then
               Dim dboColl As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection = TORTERIOAcadConn.TORTERIOAcTools.DBObjectIDCollection_to_DBObjectCollection(idColl_DOOR, actrans, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
               For Each blkref As Autodesk.AutoCAD.DatabaseServices.BlockReference In dboColl
                  Dim sOld As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(actrans, blkref.AttributeCollection, "TUER_ID")
                  ' Only door IDs without an underscore are rebuilt. The result always contains
                  ' one, so a later run skips labels it has already handled.
                  If sOld.Contains("_") = False Then
                     ' sinnlosen wert auflösen und nach ZUS_1 verschieben
                     TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(actrans, blkref.AttributeCollection, "ZUS_1", sOld, False, False)
                     ' sobald man neue raumnummer hat (lt. tabelle), dann die beiden werte richtig setzen (also raumnummer und tuerschild). verwende bezugsraum (dann alternativ manuell raumnummer
                     Dim wertRaum As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(actrans, blkref.AttributeCollection, "RA_RAUM_ID")
                     ' A blank or whitespace-only RA_RAUM_ID falls back to RA_RAUM_ID_MANUELL. If
                     ' both are empty, an old value "7" becomes "_7".
                     If wertRaum.Trim = String.Empty Then
                        wertRaum = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(actrans, blkref.AttributeCollection, "RA_RAUM_ID_MANUELL")
                     End If
                     ' Room "000PRILAVEX-012-003-000-045" and old value "7" give
                     ' "000PRILAVEX-012-003-000-045_7". The old value was also kept in ZUS_1
                     ' above.
                     TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(actrans, blkref.AttributeCollection, "TUER_ID", wertRaum & "_" & sOld, False, False)
                     Continue For
                  End If
               Next
            End If
            '
            If bOK = True Then
               ' Commit is reached only when no exception was thrown, so both passes are saved
               ' together or not at all.
               actrans.Commit()  'complete everything
            End If
            '
         Catch ex As Exception
            ' Errors go to the messaging helper with the exception attached, and the method then
            ' returns False.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
               TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei CBox-Function-Execute.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ALL, False, Nothing)
            Else
               TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error in Cboc-function-executre.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ALL, False, Nothing)
            End If
            bOK = False
         Finally
            ' Disposing a transaction that was not committed discards every attribute change made
            ' in it.
            If actrans IsNot Nothing Then
               actrans.Dispose()
               actrans = Nothing
            End If
            If doclock IsNot Nothing Then
               doclock.Dispose()
            End If
         End Try
      End If
      '
      Return bOK
      '
   End Function
End Class
''' <summary>
''' Command that copies label block references nested one level inside top-level block references
''' into model space; metadata mirrors the first class.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_DRALAZO_TuerBlkinBlk
   Inherits CBoxBase
   '
   Public Overrides ReadOnly Property AcScriptItemName As String
      Get
         If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Return "DRALAZO TuerInBlk"
         Else
            Return "DRALAZO TuerInBlk"
         End If
      End Get
   End Property
   '
   Public Overrides ReadOnly Property AcScriptItemDescription As String
      Get
         If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Return AcScriptItemGroupName & ": " & vbCrLf & "DRALAZO TuerInBlk"
         Else
            Return AcScriptItemGroupName & ": " & vbCrLf & "DRALAZO TuerInBlk"
         End If
      End Get
   End Property
   '
   Public Overrides ReadOnly Property AcScriptItemGroupName As String
      Get
         Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
      End Get
   End Property
   '
   Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
      Get
         Return True
      End Get
   End Property
   '
   Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
      Get
         If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Return "DRALAZO TuerInBlk"
         Else
            Return "DRALAZO TuerInBlk"
         End If
      End Get
   End Property
   '
   Public Overrides Function AcScriptItemDescriptionsLong() As String
      Dim functiondescription As String = ""
      If LanguageCodeShort.ToUpper.StartsWith("DE") Then
         functiondescription = "DRALAZO TuerInBlk"
         functiondescription = functiondescription & vbNewLine
      Else
         functiondescription = "DRALAZO TuerInBlk"
         functiondescription = functiondescription & vbNewLine
      End If
      Return functiondescription
   End Function
   '
   Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
      Get
         Return "TORTERIO_*,PRILAVEX"
      End Get
   End Property
   '
   Public Overrides ReadOnly Property DateFunctionIntroduction As String
      Get
         Return "2020-08-25"
      End Get
   End Property
   '
   Public Overrides ReadOnly Property DateFunctionLastUpdate As String
      Get
         Return "2020-08-25"
      End Get
   End Property
   '
   Public Overrides Function initAssembly(Path As String) As Boolean
      ' As in the first class, this always returns True.
      Dim bOK As Boolean = False
      Try
         bOK = True
      Catch ex As Exception
         Debug.Print("")
      End Try
      Return bOK
   End Function
   '
   Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
      Dim bOK As Boolean = True
      '
      If bOK = True Then
         Dim actrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
         Dim doclock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
         Try
            '-----------------------------------------------------------------------------
            doclock = AcadDoc.LockDocument  'lock the document
            actrans = AcadDoc.Database.TransactionManager.StartTransaction()
            '--------------------------------------------------------------------------------
            Dim AcBlkTblRec As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord
            ' Model space is opened for write because the extracted references are appended to it.
            AcBlkTblRec = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(actrans, AcadDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
            ' top-level nach Blockreferenzen scannen
            For Each blkID As Autodesk.AutoCAD.DatabaseServices.ObjectId In AcBlkTblRec
               ' Model-space entities are only read (Explode needs no more), so one on a locked
               ' layer does not stop the run.
               Dim ent As Autodesk.AutoCAD.DatabaseServices.Entity = DirectCast(actrans.GetObject(blkID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Entity)
               ' Entities that are not block references are skipped and are only read.
               If TypeOf (ent) Is Autodesk.AutoCAD.DatabaseServices.BlockReference Then
                  Dim blk As Autodesk.AutoCAD.DatabaseServices.BlockReference = DirectCast(ent, Autodesk.AutoCAD.DatabaseServices.BlockReference)
                  ' exploden
                  Dim objcoll As New Autodesk.AutoCAD.DatabaseServices.DBObjectCollection
                  ' Explode fills the collection with copies of the block's contents transformed
                  ' to this reference's position. The original reference stays in the drawing, so
                  ' each run adds another set of copies, and nothing here checks for earlier ones.
                  blk.Explode(objcoll)
                  For Each ent2 As Autodesk.AutoCAD.DatabaseServices.Entity In objcoll
                     ' Only block references found one level down are considered; deeper nesting
                     ' is not searched.
                     If TypeOf (ent2) Is Autodesk.AutoCAD.DatabaseServices.BlockReference Then
                        ' The layer is compared with "=", so the file's Option Compare setting
                        ' decides whether case matters.
                        Dim blkent As Autodesk.AutoCAD.DatabaseServices.BlockReference = DirectCast(ent2, Autodesk.AutoCAD.DatabaseServices.BlockReference)
                        ' schauen um auf P_HB_OT_LABL_B liegen
                        If blkent.Layer = "P_HB_OT_LABL_B" Then
                           ' ins modelspace verschieben
                           AcBlkTblRec.AppendEntity(blkent)
                           ' Registering the appended copy with the transaction is needed so that
                           ' Commit keeps it and a failure discards it.
                           actrans.AddNewlyCreatedDBObject(blkent, True)
                        Else
                           ' A copy that is not appended is freed here.
                           ent2.Dispose()
                        End If
                     Else
                        ' Exploded copies that are not block references are never added to the
                        ' database and are freed here.
                        ent2.Dispose()
                     End If
                  Next
               Else
                  Continue For
               End If
            Next
            '
            If bOK = True Then
               ' As in the first class, commit happens only when no exception was thrown, so
               ' either all copies are added or none are.
               actrans.Commit()  'complete everything
            End If
            '
         Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
               TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei CBox-Function-Execute.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ALL, False, Nothing)
            Else
               TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error in Cboc-function-executre.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ALL, False, Nothing)
            End If
            ' Any exception, including a failed cast during the loops, ends here with nothing
            ' committed.
            bOK = False
         Finally
            ' Transaction first, then lock, in the same order as in the first class.
            If actrans IsNot Nothing Then
               actrans.Dispose()
               actrans = Nothing
            End If
            If doclock IsNot Nothing Then
               doclock.Dispose()
            End If
         End Try
      End If
      '
      Return bOK
      '
   End Function
End Class
#End Region

' Provides three serializable script items derived from CBoxBase that act on the active drawing's
' symbol tables: one adds a dimension style, one adds a layer, and one moves text-bearing entities
' from one text style to another. Each class returns localized names and descriptions, switching
' to German when LanguageCodeShort starts with "DE". Each also exposes editable properties whose
' attributes place them in a property grid under "Function-Details". The host sets those
' properties and then calls executeFunction with a Document. Every executeFunction checks its
' stored names, locks the document, starts one transaction, asks
' CBoxToolsCAD.importSymbTableFromTemplate for a record, makes its changes and commits, then
' disposes the transaction and the lock in Finally. Success is reported through the Boolean
' result, and problems are reported through AcSendMessage or MessageAdd2 rather than thrown to the
' caller.
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
''' <summary>
''' Creates a dimension style named by DimstyleName and can make it current. The two private fields
''' hold the values edited in the grid and are serialized with the object.
''' </summary>
<Serializable()> Public Class AcScriptObjects_CreateDimstyle
    Inherits CBoxBase


    ''' <summary>
    ''' Holds the name of the style to create. The setter stores it trimmed and keeps the previous
    ''' value when the input contains disallowed characters.
    ''' </summary>
    Private pDimstyleName As String = "DimStyle1"
    ''' <summary>
    ''' When True, executeFunction makes the new style current and also loads its settings into the
    ''' drawing's dimension variables.
    ''' </summary>
    Private pDimstyleActivate As Boolean = True


    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' The code is uppercased before the test, so "de" becomes "DE" and selects German,
            ' while a code such as "en" falls through to English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Erstellen - Bemaßungsstil"
            Else
                Return "Create - Dimstyle"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' Prefixes the group name, so the text reads as the group label, a colon, and then
                ' the description on a new line.
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "Erstellen eines neuen Bemaßungsstils, Details des neuen Bemaßungsstils werden (wenn vorhanden) aus der Vorlage importiert."
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "Create a new Dimstyle, properties of the dimstyle will be imported from the template (if a dimstyle with that name does exist in the template)."
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' Looks up the group label by the integer language code; all three classes in this
            ' file use the same lookup.
            Return TORTERIO.CBox.CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            ' Always returns True, so the item is never greyed out by this class.
            Return True
        End Get
    End Property

    'this is the item name which will be shown in menus, dialogs    
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Erstellen - Bemaßungsstil"
            Else
                Return "Create - Dimstyle"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds the help text as a first sentence, a blank line (vbNewLine followed by an empty
    ''' string), and then a paragraph on template versus copy behaviour.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strAnsw As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            strAnsw = "Diese Funktion erstellt einen neuen Bemaßungsstil und macht diesen optional zum aktiven Bemaßungsstil."
            strAnsw &= vbNewLine & ""
            strAnsw &= vbNewLine & "Ist ein Bemaßungsstil mit diesem Namen in der CBox-Vorlagedatei enthalten, werden die Eigenschaften von der Vorlage importiert und verwendet, anderenfalls wird der Bemaßungsstil mit Standareigenschaften erstellt (Kopie des aktuellen Bemaßungsstils)."
        Else
            strAnsw = "This function creates a new dimstyle and activates it optionally."
            strAnsw &= vbNewLine & ""
            strAnsw &= vbNewLine & "If the CBox-Template contains a dimstyle with that name the properties will be used from the template, otherwise the dimstyle will be created with default settings (copy of the current dimstyle)."
        End If
        Return strAnsw
    End Function
    ''' <summary>
    ''' Performs no setup and returns True whatever Path holds.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bAnsw As Boolean = False
        Try
            bAnsw = True
        Catch ex As Exception
        End Try
        Return bAnsw
    End Function
    ''' <summary>
    ''' Returns False when the name is empty or the database work throws. Otherwise the style comes
    ''' from the template helper or is a renamed copy of the current style, and it is made current
    ''' if pDimstyleActivate is set.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim bAnsw As Boolean = True

        ' Trim makes a name of only spaces count as empty, so nothing is locked or opened for it.
        If bAnsw AndAlso String.IsNullOrEmpty(pDimstyleName.Trim()) Then
            bAnsw = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                AcSendMessage(vbNewLine & "Kein Bemaßungsstilname angegeben, Funktion abgebrochen.", True, False, True)
            Else
                AcSendMessage(vbNewLine & "No dimstyle-name defined, function cancelled.", True, False, True)
            End If
        End If

        If bAnsw Then
            Dim docLck As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim actTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Try
                ' The lock is taken before the transaction starts and released after the
                ' transaction is disposed, so all database work happens while the document is
                ' locked.
                docLck = AcadDoc.LockDocument
                actTrans = AcadDoc.Database.TransactionManager.StartTransaction
                ' The string "DimStyleTableID" selects the symbol table the helper works on. The
                ' returned id is checked below before it is used.
                Dim dimstyleID As ObjectId = CBoxToolsCAD.importSymbTableFromTemplate(pDimstyleName, "DimStyleTableID", AcadDoc.Database, actTrans, TORTERIOTools.TORTERIOMessaging.MsgTypes.LogOnly)

                ' An invalid or erased id, such as ObjectId.Null, leads to a copy of the current
                ' style instead.
                If Not dimstyleID.IsValid OrElse dimstyleID.IsErased Then
                    ' Database.Dimstyle holds the id of the current style. It is opened read-only
                    ' because it is only copied.
                    Dim dimstyleCurrent As DimStyleTableRecord = actTrans.GetObject(AcadDoc.Database.Dimstyle, OpenMode.ForRead)
                    Dim dimstyleNew As DimStyleTableRecord
                    ' Clone yields an in-memory copy carrying every setting of the current style;
                    ' only the name is changed before the copy is added.
                    dimstyleNew = dimstyleCurrent.Clone
                    dimstyleNew.Name = pDimstyleName
                    ' The table is opened ForWrite only on this path, because Add needs write
                    ' access.
                    Dim dimstyleTable As DimStyleTable = actTrans.GetObject(AcadDoc.Database.DimStyleTableId, OpenMode.ForWrite)
                    dimstyleID = dimstyleTable.Add(dimstyleNew)
                    ' Registering the new record hands it to the transaction, so Commit keeps it
                    ' and a Dispose without Commit discards it.
                    actTrans.AddNewlyCreatedDBObject(dimstyleNew, True)
                End If
                If dimstyleID.IsValid Then
                    If pDimstyleActivate Then
                        ' Assigning Dimstyle only switches which style is current. SetDimstyleData
                        ' then copies the record's values into the header dimension variables, so
                        ' the next dimension drawn uses them.
                        AcadDoc.Database.Dimstyle = dimstyleID
                        AcadDoc.Database.SetDimstyleData(actTrans.GetObject(dimstyleID, OpenMode.ForRead))
                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating dimstyle / Fehler beim Anlegen des Bemaßungsstils.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    bAnsw = False
                End If
                ' Commit happens inside the Try. If anything throws first, the Dispose in Finally
                ' ends the transaction uncommitted, and all its changes, including an added
                ' record, are rolled back.
                If actTrans IsNot Nothing Then actTrans.Commit()
                bAnsw = True
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating textstyle: / Fehler beim Erstellen eines Textstils: " & vbNewLine & pDimstyleName, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                bAnsw = False
            Finally
                If actTrans IsNot Nothing Then
                    ' The transaction is disposed before the lock, so the database work is
                    ' finished while the document is still locked.
                    actTrans.Dispose()
                    actTrans = Nothing
                End If
                If docLck IsNot Nothing Then
                    docLck.Dispose()
                    docLck = Nothing
                End If
            End Try
        End If

        Return bAnsw
    End Function

    ''' <summary>
    ''' These attributes show the property in the grid with the label "Dimstyle-Name".
    ''' DefaultValue("") only tells the grid which value counts as the default.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue("")>
    <System.ComponentModel.DisplayName("Dimstyle-Name")>
    <System.ComponentModel.Description("Name of the dimstyle to create / Name des zu erstellenden Bemaßungsstils.")>
    <System.ComponentModel.Category("Function-Details")>
    Property DimstyleName() As String
        Get
            DimstyleName = pDimstyleName
        End Get
        Set(Value As String)
            ' IndexOfAny finds any character from DisallowedCharForNAMES. A single hit rejects the
            ' whole name with a message box, and the stored name stays unchanged. An empty string
            ' has no hits and is stored, and executeFunction later refuses it.
            If Value.Trim.IndexOfAny(TORTERIO.CBox.CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Bemaßungsstil-Name enthält nicht zulässige Zeichen " &
                            "(nicht zulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                Else
                    MsgBox("Dimstyle-Name contains invalid characters " &
                            "(not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                End If
            Else
                pDimstyleName = Value.Trim
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(True)>
    <System.ComponentModel.DisplayName("Dimstyle activate")>
    <System.ComponentModel.Description("Make dimstyle to the active one / Bemaßungsstil zum aktuellen Textstil machen.")>
    <System.ComponentModel.Category("Function-Details")>
    Property CommandAutoFinalize() As Boolean
        Get
            CommandAutoFinalize = pDimstyleActivate
        End Get
        Set(Value As Boolean)
            pDimstyleActivate = Value
        End Set
    End Property


End Class

''' <summary>
''' Creates a layer named by LayerName, taken from the template when the helper supplies one or
''' copied from the current layer otherwise, and can make it the current layer.
''' </summary>
<Serializable()> Public Class AcScriptObjects_CreateLayer
    Inherits CBoxBase


    ''' <summary>
    ''' Holds the layer name, stored trimmed. It may be empty, in which case executeFunction
    ''' cancels.
    ''' </summary>
    Private pLayerName As String = "Layer1"
    ''' <summary>
    ''' When True, the new layer becomes the current layer (Clayer) after creation.
    ''' </summary>
    Private pLayerActivate As Boolean = True


    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Erstellen - Layer"
            Else
                Return "Create - Layer"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "Erstellen eines neuen Layers, Layerdetails werden (wenn vorhanden) aus der Vorlage importiert."
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "Create a new Layer, properties of the layer will be imported from the template (if a layer with that name does exist in the template)."
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return TORTERIO.CBox.CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    'this is the item name which will be shown in menus, dialogs    
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Erstellen - Layer"
            Else
                Return "Create - Layer"
            End If
        End Get
    End Property
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strAnsw As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            strAnsw = "Diese Funktion erstellt einen neuen Layer und macht diesen optional zum aktiven Layer."
            strAnsw &= vbNewLine & ""
            strAnsw &= vbNewLine & "Ist ein Layer mit diesem Namen in der CBox-Vorlagedatei enthalten, werden die Eigenschaften von der Vorlage importiert und verwendet, anderenfalls wird der Layer als Kopie des aktuellen Layers erstellt."
        Else
            strAnsw = "This function creates a new layer and activates it optionally."
            strAnsw &= vbNewLine & ""
            strAnsw &= vbNewLine & "If the CBox-Template contains a layer with that name the properties will be used from the template, otherwise the layer will be created as a copy of the current layer."
        End If
        Return strAnsw
    End Function
    ''' <summary>
    ''' Performs no setup; it returns True for any Path.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bAnsw As Boolean = False
        Try
            bAnsw = True
        Catch ex As Exception
        End Try
        Return bAnsw
    End Function
    ''' <summary>
    ''' Follows the same lock, transaction, template-or-copy sequence as the dimension style item,
    ''' but works on the layer table and changes only Clayer when activating.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim bAnsw As Boolean = True

        ' For example, a stored name of "" stops here with a command-line message and a False
        ' result, before the document is locked.
        If bAnsw AndAlso String.IsNullOrEmpty(pLayerName.Trim()) Then
            bAnsw = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                AcSendMessage(vbNewLine & "Kein Layername angegeben, Funktion abgebrochen.", True, False, True)
            Else
                AcSendMessage(vbNewLine & "No layer-name defined, function cancelled.", True, False, True)
            End If
        End If

        If bAnsw Then
            Dim docLck As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim actTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Try
                docLck = AcadDoc.LockDocument
                actTrans = AcadDoc.Database.TransactionManager.StartTransaction
                ' The string "LayerTableId" selects the layer table for the template helper.
                Dim layerID As ObjectId = CBoxToolsCAD.importSymbTableFromTemplate(pLayerName, "LayerTableId", AcadDoc.Database, actTrans, TORTERIOTools.TORTERIOMessaging.MsgTypes.LogOnly)

                If Not layerID.IsValid OrElse layerID.IsErased Then
                    ' Clayer is the id of the current layer. Cloning it carries over that layer's
                    ' colour, linetype and other record settings to the new layer.
                    Dim layerCurrent As LayerTableRecord = actTrans.GetObject(AcadDoc.Database.Clayer, OpenMode.ForRead)
                    Dim layerNew As LayerTableRecord
                    layerNew = layerCurrent.Clone
                    layerNew.Name = pLayerName
                    Dim layerTable As LayerTable = actTrans.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForWrite)
                    layerID = layerTable.Add(layerNew)
                    ' Without this registration the new record would not belong to the
                    ' transaction, and Commit would not manage it.
                    actTrans.AddNewlyCreatedDBObject(layerNew, True)
                End If
                If layerID.IsValid Then
                    ' Only the current-layer id changes. New entities take their layer properties
                    ' from the layer record itself, so no header data needs copying.
                    If pLayerActivate Then AcadDoc.Database.Clayer = layerID
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating layer / Fehler beim Erstellen des Layers ('" & pLayerName & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    bAnsw = False
                End If
                ' StartTransaction has succeeded by this point, so actTrans is set and Commit can
                ' be called without a null check.
                actTrans.Commit()
                bAnsw = True
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating layer: / Fehler beim Erstellen eines Layers: " & vbNewLine & pLayerName, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                bAnsw = False
            Finally
                If actTrans IsNot Nothing Then
                    actTrans.Dispose()
                    actTrans = Nothing
                End If
                If docLck IsNot Nothing Then
                    docLck.Dispose()
                    docLck = Nothing
                End If
            End Try
        End If

        Return bAnsw
    End Function


    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue("")>
    <System.ComponentModel.DisplayName("Layer-Name")>
    <System.ComponentModel.Description("Name of the layer to create / Name des zu erstellenden Layers.")>
    <System.ComponentModel.Category("Function-Details")>
    Property LayerName() As String
        Get
            LayerName = pLayerName
        End Get
        Set(Value As String)
            ' Input that is empty or only spaces is stored as "", so "   " becomes "". Any other
            ' input is trimmed and checked against DisallowedCharForNAMES.
            If Value.Trim.Length = 0 Then
                pLayerName = Value.Trim
            ElseIf Value.Trim.IndexOfAny(TORTERIO.CBox.CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Layer-Name enthält nicht zulässige Zeichen " &
                            "(nicht zulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                Else
                    MsgBox("Layer-Name contains invalid characters " &
                            "(not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                End If
            Else
                pLayerName = Value.Trim
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(True)>
    <System.ComponentModel.DisplayName("Layer activate")>
    <System.ComponentModel.Description("Make layer to the active layer / Layer zum aktuellen Layer machen.")>
    <System.ComponentModel.Category("Function-Details")>
    Property CommandAutoFinalize() As Boolean
        Get
            CommandAutoFinalize = pLayerActivate
        End Get
        Set(Value As Boolean)
            pLayerActivate = Value
        End Set
    End Property

End Class

''' <summary>
''' Finds the old and new text styles, then walks model space and every block table record. It
''' points single-line text, multiline text, attribute definitions and block attributes that use the
''' old style at the new one.
''' </summary>
<Serializable()> Public Class AcScriptObjects_ChangeTextstyle
    Inherits CBoxBase


    ''' <summary>
    ''' Both names default to "TextStyle1". The setters trim input but do not check it for
    ''' disallowed characters.
    ''' </summary>
    Private pTextstyleNameOld As String = "TextStyle1"
    Private pTextstyleNameNew As String = "TextStyle1"


    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Textstil tauschen"
            Else
                Return "Replace Textstyle"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "Bei allen Elementen, die den alten Textstil verwenden, wir der neue Textstil gesetzt"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "The new textstyle will be set on all elements using the old textstyle"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return TORTERIO.CBox.CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    'this is the item name which will be shown in menus, dialogs    
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Textstil tauschen"
            Else
                Return "Replace Textstyle"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The long description repeats the short one, including the group prefix.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strAnsw As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            strAnsw = AcScriptItemGroupName & ": " & vbNewLine &
                        "Bei allen Elementen, die den alten Textstil verwenden, wir der neue Textstil gesetzt"
        Else
            strAnsw = AcScriptItemGroupName & ": " & vbNewLine &
                        "The new textstyle will be set on all elements using the old textstyle"
        End If
        Return strAnsw
    End Function
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bAnsw As Boolean = False
        Try
            bAnsw = True
        Catch ex As Exception
        End Try
        Return bAnsw
    End Function
    ''' <summary>
    ''' Returns False only for an empty name or an exception. If either style cannot be resolved, no
    ''' entity is changed, the empty transaction commits, and the result is still True.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim bAnsw As Boolean = True

        ' The setters trim their input, so a name of only spaces arrives here as "" and is caught
        ' by this check.
        If bAnsw AndAlso (pTextstyleNameOld = String.Empty OrElse pTextstyleNameNew = String.Empty) Then
            bAnsw = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                AcSendMessage(vbNewLine & "Kein Textstilname angegeben, Funktion abgebrochen.", True, False, True)
            Else
                AcSendMessage(vbNewLine & "No textstyle-name defined, function cancelled.", True, False, True)
            End If
        End If

        If bAnsw Then
            Dim docLck As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim actTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Try
                docLck = AcadDoc.LockDocument
                actTrans = AcadDoc.Database.TransactionManager.StartTransaction

                ' Only the Id of this record is used below. The IsNot Nothing check treats Nothing
                ' as meaning no such style exists in the drawing.
                Dim txtstyleDef As TextStyleTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getTextStyleDef(actTrans, AcadDoc.Database, pTextstyleNameOld, OpenMode.ForWrite)
                ' The new style goes through the template helper, so it can be brought into the
                ' drawing before any entity is pointed at it.
                Dim txtstyleID As ObjectId = CBoxToolsCAD.importSymbTableFromTemplate(pTextstyleNameNew, "TextStyleTableID", AcadDoc.Database, actTrans, TORTERIOTools.TORTERIOMessaging.MsgTypes.LogOnly)
                If txtstyleDef IsNot Nothing AndAlso txtstyleID.IsValid Then
                    ' Model space is processed first with its own call.
                    Dim btrAct As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(actTrans, AcadDoc.Database, OpenMode.ForWrite)
                    ChangeElementsByBTR(btrAct, actTrans, txtstyleDef.Id, txtstyleID)
                    Dim bT As BlockTable = actTrans.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForWrite)
                    Dim bTrecordId As ObjectId
                    ' The block table enumerates every record, including model space again, the
                    ' layouts and the block definitions. This means text inside block definitions
                    ' is switched as well.
                    For Each bTrecordId In bT
                        Dim btrPaperAct As BlockTableRecord = actTrans.GetObject(bTrecordId, OpenMode.ForWrite)
                        ChangeElementsByBTR(btrPaperAct, actTrans, txtstyleDef.Id, txtstyleID)
                    Next
                End If

                If actTrans IsNot Nothing Then actTrans.Commit()
                bAnsw = True
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error changing textstyle: / Fehler beim tauschen eines Textstils: " & vbNewLine &
                                                  pTextstyleNameOld & "-->" & pTextstyleNameNew, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                bAnsw = False
            Finally
                If actTrans IsNot Nothing Then
                    actTrans.Dispose()
                    actTrans = Nothing
                End If
                If docLck IsNot Nothing Then
                    docLck.Dispose()
                    docLck = Nothing
                End If
            End Try
        End If

        Return bAnsw
    End Function

    ''' <summary>
    ''' Scans one block table record and rewrites only those entities whose style id equals
    ''' oldTextStyleID. Other entity types, and text already on another style, are left unchanged.
    ''' The caller's transaction must stay open for the whole scan.
    ''' </summary>
    Sub ChangeElementsByBTR(ByVal btr As BlockTableRecord,
                            ByVal ttrAct As Transaction,
                            ByVal oldTextStyleID As ObjectId,
                            ByVal newTextStyleID As ObjectId)
        Dim ObjID As ObjectId
        For Each ObjID In btr

            ' Read only; an entity is reopened for write when its style changes.
            Dim EntAct As Entity = ttrAct.GetObject(ObjID, OpenMode.ForRead)

            If TypeOf EntAct Is DBText Then

                Dim txt = CType(EntAct, DBText)
                ' The colon joins both statements under the single-line If, so the write upgrade
                ' and the assignment happen only for a matching style id.
                If txt.TextStyleId = oldTextStyleID Then ttrAct.GetObject(ObjID, OpenMode.ForWrite) : txt.TextStyleId = newTextStyleID

            ElseIf TypeOf EntAct Is AttributeDefinition Then

                Dim att = CType(EntAct, AttributeDefinition)
                If att.TextStyleId = oldTextStyleID Then ttrAct.GetObject(ObjID, OpenMode.ForWrite) : att.TextStyleId = newTextStyleID

            ElseIf TypeOf EntAct Is AttributeReference Then

                Dim attRef = CType(EntAct, AttributeReference)
                If attRef.TextStyleId = oldTextStyleID Then ttrAct.GetObject(ObjID, OpenMode.ForWrite) : attRef.TextStyleId = newTextStyleID

            ElseIf TypeOf EntAct Is MText Then

                Dim mtxt = CType(EntAct, MText)
                If mtxt.TextStyleId = oldTextStyleID Then ttrAct.GetObject(ObjID, OpenMode.ForWrite) : mtxt.TextStyleId = newTextStyleID

            ElseIf TypeOf EntAct Is BlockReference Then

                Dim blRef As BlockReference = CType(EntAct, BlockReference)
                ' AttributeCollection holds the ids of this insert's attribute references. For
                ' example, an insert with three attributes yields three ids, and each is checked
                ' separately, because attributes are not entities of the block table record
                ' itself.
                If Not blRef.AttributeCollection Is Nothing Then
                    If blRef.AttributeCollection.Count > 0 Then
                        For Each AttID As ObjectId In blRef.AttributeCollection
                            ' Each attribute is opened ForRead in the same transaction and reopened
                            ' ForWrite only when its own style id matches the old style.
                            Dim attRef As AttributeReference = ttrAct.GetObject(AttID, OpenMode.ForRead)
                            If attRef.TextStyleId = oldTextStyleID Then ttrAct.GetObject(AttID, OpenMode.ForWrite) : attRef.TextStyleId = newTextStyleID
                        Next
                    End If
                End If

            End If
        Next
    End Sub

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue("")>
    <System.ComponentModel.DisplayName("Textstyle-Name-ALT")>
    <System.ComponentModel.Description("Name of the textstyle to be changed / Name des zu ersetzenden Textstils.")>
    <System.ComponentModel.Category("Function-Details")>
    Property TextstyleNameOLD() As String
        Get
            ' Returns the trimmed old style name as stored by the setter.
            TextstyleNameOLD = pTextstyleNameOld
        End Get
        Set(Value As String)
            ' Trims the input without any character check. The name is only looked up later,
            ' through getTextStyleDef.
            pTextstyleNameOld = Value.Trim
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue("")>
    <System.ComponentModel.DisplayName("Textstyle-Name-NEU")>
    <System.ComponentModel.Description("Name of the textstyle to be set / Name des zu setzenden Textstils.")>
    <System.ComponentModel.Category("Function-Details")>
    Property TextstyleNameNEW() As String
        Get
            TextstyleNameNEW = pTextstyleNameNew
        End Get
        Set(Value As String)
            ' Trims the input. The name is resolved later through the template helper, which may
            ' bring the style into the drawing.
            pTextstyleNameNew = Value.Trim
        End Set
    End Property

End Class

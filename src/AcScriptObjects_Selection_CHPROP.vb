' Changes the layer, color, linetype and lineweight of the objects in a stored selection, but only
' in the active drawing. The settings live in the private fields at the end of the class and are
' shown in a property grid through attributes; the color is held as a string so it can be
' serialized. executeFunction first checks activation and the settings, then takes the stored ids.
' It keeps them only if they belong to the active document's database, and edits every entity in
' one locked transaction, opening an entity for write only when a value differs. Layer and
' linetype ids are resolved once and reused for the rest of the loop, and the other members give
' the base class its localized names and descriptions.
Imports System.Reflection
Imports System.IO
Imports System.Security

Imports Autodesk.AutoCAD.Runtime
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Application

Imports acCol = Autodesk.AutoCAD.Colors
Imports acDbSrv = Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

''' <summary>
''' Marked serializable with its settings in plain fields so a configured item can be stored; the
''' color is stored through EntColorStr, because EntColor is excluded from XML serialization.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_Selection_CHPROP
    Inherits CBoxBase


    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' The language is chosen by prefix: any short language code starting with "DE", in any
            ' case, gets the German text, and every other code gets English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                '####################################################################################################################################
                '#####  REPLACE TEXT

                Return "Selektion - Eigenschaften ändern"
            Else
                '#####  REPLACE TEXT

                Return "Selection - change properties"


                '#####  REPLACE TEXT
                '####################################################################################################################################

            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            ' Puts the group name from AcScriptItemGroupName, a colon and a line break before the
            ' short name, e.g. group "G" gives "G: " + CRLF + "Selection - change properties".
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                '####################################################################################################################################
                '#####  REPLACE TEXT

                Return AcScriptItemGroupName & ": " & vbCrLf & "Selektion - Eigenschaften ändern"

            Else
                '#####  REPLACE TEXT

                Return AcScriptItemGroupName & ": " & vbCrLf & "Selection - change properties"

                '#####  REPLACE TEXT
                '####################################################################################################################################

            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is looked up with the integer form of the language code, so it
            ' follows the same language setting as the texts here.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            ' Same texts as AcScriptItemName, but LanguageCodeShort is read through the base class
            ' name.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                '####################################################################################################################################
                '#####  REPLACE TEXT

                Return "Selektion - Eigenschaften ändern"
            Else
                '#####  REPLACE TEXT

                Return "Selection - change properties"

                '#####  REPLACE TEXT
                '####################################################################################################################################

            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the long help text as two paragraphs separated by a blank line; the second tells the
    ''' user the selection must already exist.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim pRet As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            '####################################################################################################################################
            '#####  REPLACE TEXT

            pRet = "Diese Funktion verwendet die vorige Selektion und ändert die Eigenschaften der Objekte entsprechend dieser neuen Angaben."
            pRet &= vbCrLf & vbCrLf & "Die Selektion muss zuvor mittels CBox Funktion 'Selektion bilden' gebaut worden sein"

            '#####  REPLACE TEXT
            '####################################################################################################################################

        Else
            pRet = "This function uses the selection-set build previously and changes the properties of the objects according to these new settings."
            pRet &= vbCrLf & vbCrLf & "The selection has to be build before using CBox function 'Selection create'."

        End If

        Return pRet

    End Function

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-01-07"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2023-08-29"
        End Get
    End Property

    ''' <summary>
    ''' No setup is needed; the only statement inside the Try cannot throw, so this returns True.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim pRet As Boolean = False

        'Your init-function could come here

        Try
            pRet = True

        Catch ex As Exception

        End Try

        Return pRet

    End Function


    ''' <summary>
    ''' Returns False when the module is not activated, when the settings fail validation, when a
    ''' layer or linetype cannot be resolved, or when an exception is caught.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean

        Dim pRet As Boolean = True

        ' Activation is checked for the assembly this class lives in; if it is not activated
        ' nothing is touched and a message naming the registration app and the assembly is queued.
        If IsActivated(Assembly.GetExecutingAssembly) Then

            'Code to be executed:

            Dim pErrOccured As Boolean = True

            'Error-Check:
            If pRet Then
                ' A layer change needs a target name, and a whitespace-only name counts as empty.
                ' EntLayerChange defaults to True and EntLayer to "", so a freshly created item
                ' stops here until a layer name is entered or the layer change is switched off.
                If pEntLayer.Trim.Length <= 0 AndAlso pEntLayerChange Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        Call TORTERIOMessaging.MessageAdd2("Layer kann nicht geändert werden, kein Layername angegeben, Funktion abgebrochen.")
                    Else
                        Call TORTERIOMessaging.MessageAdd2("Layername can't be modified, no new layername defined, function cancelled.")
                    End If
                    pRet = False
                End If
            End If
            If pRet Then
                ' At least one of the four change flags must be on, otherwise there is nothing to
                ' do and the run stops before reading the selection.
                If Not pEntLayerChange AndAlso Not pEntColorChange AndAlso Not pEntLineTypeChange AndAlso Not pEntLineWeightChange Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        Call TORTERIOMessaging.MessageAdd2("Keine Eigenschaften aktiviert, die zu ändern sind, Funktion abgebrochen.")
                    Else
                        Call TORTERIOMessaging.MessageAdd2("No properties activated to be modified, function cancelled.")
                    End If
                    pRet = False

                Else

                End If
            End If

            ' Stays Nothing unless the stored selection passes the database check below.
            Dim AllSelObjs() As ObjectId = Nothing
            If pRet Then

                'Ensure that there's a selection in CBox variables:
                Dim SelObjs() As acDbSrv.ObjectId = SelectionSetHelper.CBoxSelection_GET()

                'Only collect objects from the same drawing:
                If Not SelObjs Is Nothing AndAlso SelObjs.Length > 0 Then
                    ' Only the first id's database is compared with the active drawing's. A
                    ' selection stored from another drawing (even one of the same file name,
                    ' such as two unsaved drawings) is treated as no selection.
                    If SelObjs(0).Database Is AcadDoc.Database Then
                        AllSelObjs = SelObjs
                    End If
                End If

                ' Covers both an empty stored selection and one taken from another drawing. This
                ' message goes to the command line through AcSendMessage, not to the message list,
                ' and clearing pErrOccured means no transaction is started.
                If AllSelObjs Is Nothing OrElse AllSelObjs.Length <= 0 Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        Call TORTERIOAcConn.AcSendMessage("Keine Objekte vorselektiert (aus 'Selektion bilden'), Funktion abgebrochen.", True, False, True)
                    Else
                        Call TORTERIOAcConn.AcSendMessage("No objects pre-selected (from function 'Selection create', function cancelled.", True, False, True)
                    End If
                    pErrOccured = False
                End If
            End If

            'Check variables for invalid object ID:
            Dim LayerId As ObjectId = ObjectId.Null
            ' Set after the first failed layer creation, so later entities skip the layer step and
            ' the error is reported only once.
            Dim LayerErr As Boolean = False

            ' Cached linetype id: Null until the name is first resolved, then reused for every
            ' later entity.
            Dim LineTypeId As acDbSrv.ObjectId = ObjectId.Null
            Dim LineTypeErr As Boolean = False

            'Get element to modify:

            If pRet AndAlso pErrOccured Then
                ' Declared outside the Try so Finally can dispose whichever of the two was
                ' actually created.
                Dim acDocLk As DocumentLock = Nothing
                Dim acTrans As acDbSrv.Transaction = Nothing

                ' The document is locked before the transaction starts; Finally releases them in
                ' reverse order, transaction first, then lock.
                Try

                    'Get the Lock for the Database of the Document
                    acDocLk = AcadDoc.LockDocument()
                    acTrans = AcadDoc.Database.TransactionManager.StartTransaction

                    'Check each element in array:
                    For Each SelObjID As acDbSrv.ObjectId In AllSelObjs
                        ' Opened for read only; each property block below calls UpgradeOpen only
                        ' when its value differs, so entities that already match are never opened
                        ' for write. The cast expects every stored id to be an Entity; any other
                        ' object throws into the Catch, which discards the whole transaction.
                        Dim TmpEnt As acDbSrv.Entity = CType(acTrans.GetObject(SelObjID, acDbSrv.OpenMode.ForRead), acDbSrv.Entity)

                        If pEntLayerChange Then

                            ' The layer names are compared ignoring case: an entity on "WALLS" is
                            ' left alone when the target is "walls".
                            If TmpEnt.Layer.ToUpper <> pEntLayer.ToUpper Then

                                If LayerErr Then
                                    'no action
                                Else
                                    'Validate layer:
                                    If LayerId.IsValid = False Then
                                        ' The layer is created or looked up only once, when the
                                        ' first entity needs moving; LayerId then keeps the result
                                        ' for every later entity.
                                        LayerId = CBoxToolsCAD.createLayer(acTrans, AcadDoc.Database, pEntLayer, False)
                                    End If

                                    ' An invalid id means the layer could not be made. The entity
                                    ' keeps its layer, LayerErr is set, and the loop goes on with
                                    ' the other properties and entities.
                                    If LayerId.IsValid Then
                                        If Not TmpEnt.IsWriteEnabled Then
                                            TmpEnt.UpgradeOpen()
                                        End If
                                        ' Assigned by id rather than by name, so the entity points
                                        ' at exactly the record returned by createLayer.
                                        TmpEnt.LayerId = LayerId
                                    Else
                                        If Not LayerErr Then
                                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                                Call TORTERIOMessaging.MessageAdd2("Layer konnte nicht erstellt werden.")
                                            Else
                                                Call TORTERIOMessaging.MessageAdd2("Layer could not be created.")
                                            End If
                                            LayerErr = True
                                            pRet = False
                                        End If
                                    End If
                                End If


                            End If
                        End If

                        If pEntColorChange Then
                            ' EntColor is rebuilt from pEntColorStr on every read, so each entity
                            ' is compared with a freshly converted Color.
                            If TmpEnt.Color <> EntColor Then
                                If Not TmpEnt.IsWriteEnabled Then
                                    TmpEnt.UpgradeOpen()
                                End If
                                TmpEnt.Color = EntColor
                            End If
                        End If

                        If pEntLineTypeChange Then

                            ' The linetype names are compared ignoring case; with the default
                            ' "byLayer", an entity whose linetype reads "ByLayer" is skipped.
                            If TmpEnt.Linetype.ToUpper <> pEntLineTypeName.ToUpper Then
                                If LineTypeErr Then
                                    'no action
                                Else
                                    ' The entity is opened for write before the linetype is
                                    ' resolved, so it is upgraded even when the lookup that
                                    ' follows fails.
                                    If Not TmpEnt.IsWriteEnabled Then
                                        TmpEnt.UpgradeOpen()
                                    End If

                                    ' Fast path taken once an earlier entity has resolved the
                                    ' linetype.
                                    If LineTypeId.IsValid Then
                                        TmpEnt.LinetypeId = LineTypeId
                                    Else
                                        Dim LinetypeIdLocal As ObjectId = ObjectId.Null

                                        Dim acLineTypTbl As acDbSrv.LinetypeTable
                                        ' The table is opened for read only; it is only searched
                                        ' here, never changed.
                                        acLineTypTbl = acTrans.GetObject(AcadDoc.Database.LinetypeTableId, acDbSrv.OpenMode.ForRead)

                                        ' The linetype is already defined in the drawing: take its
                                        ' id and cache it for the rest of the loop.
                                        If acLineTypTbl.Has(pEntLineTypeName) Then
                                            LineTypeId = acLineTypTbl.Item(pEntLineTypeName)
                                            TmpEnt.LinetypeId = LineTypeId
                                        Else
                                            'Linetype doesn't exist in current doc, import from template:
                                            If CBoxToolsCAD.findLinetypeByNameInTemplate(pEntLineTypeName) Then
                                                ' The linetype is not in the drawing, but the
                                                ' template defines it, so the record is imported
                                                ' into this database inside the same transaction; a
                                                ' rollback therefore also drops the import. The
                                                ' string argument names the symbol table to import
                                                ' into.
                                                LinetypeIdLocal = CBoxToolsCAD.importSymbTableFromTemplate(pEntLineTypeName, "LinetypeTableId", AcadDoc.Database, acTrans, TORTERIOMessaging.MsgTypes.DebugInfoError)
                                                ' On success the imported id is both applied and
                                                ' cached, so later entities take the fast path.
                                                If LinetypeIdLocal.IsValid Then
                                                    TmpEnt.LinetypeId = LinetypeIdLocal
                                                    LineTypeId = LinetypeIdLocal
                                                Else
                                                    If Not LineTypeErr Then
                                                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                                            Call TORTERIOMessaging.MessageAdd2("Linetype konnte nicht erstellt werden ('" & pEntLineTypeName & "').")
                                                        Else
                                                            Call TORTERIOMessaging.MessageAdd2("Linetype could not be created ('" & pEntLineTypeName & "').")
                                                        End If
                                                        LineTypeErr = True
                                                        pRet = False
                                                    End If
                                                End If
                                            Else
                                                ' The name is found neither in the drawing nor in
                                                ' the template; this is reported once, and
                                                ' LineTypeErr makes later entities skip the linetype
                                                ' step.
                                                If Not LineTypeErr Then
                                                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                                        Call TORTERIOMessaging.MessageAdd2("Linetype konnte nicht erstellt werden ('" & pEntLineTypeName & "').")
                                                    Else
                                                        Call TORTERIOMessaging.MessageAdd2("Linetype could not be created ('" & pEntLineTypeName & "').")
                                                    End If
                                                    LineTypeErr = True
                                                    pRet = False
                                                End If
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                        End If

                        If pEntLineWeightChange Then
                            ' LineWeight is an enum, so ByLayer, ByBlock and explicit weights all
                            ' compare directly with <>.
                            If TmpEnt.LineWeight <> pEntLineWeight Then
                                If Not TmpEnt.IsWriteEnabled Then
                                    TmpEnt.UpgradeOpen()
                                End If
                                TmpEnt.LineWeight = pEntLineWeight
                            End If
                        End If

                    Next

                    'Changes done, commit the transaction
                    acTrans.Commit()


                Catch ex As Exception
                    ' Any exception lands here before Commit, so Finally disposes the transaction
                    ' uncommitted and none of this run's edits are kept.
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        Call TORTERIOMessaging.MessageAdd2("Fehler bei Eigenschaftenänderung.", ex)
                    Else
                        Call TORTERIOMessaging.MessageAdd2("Error modifying object properties.", ex)
                    End If
                    pRet = False
                Finally
                    ' On the normal path this runs after Commit, including runs where a layer or
                    ' linetype failed, so edits to the other properties are still saved.
                    If acTrans IsNot Nothing Then
                        acTrans.Dispose()
                        acTrans = Nothing
                    End If
                    ' The lock is released last, only after the transaction has ended.
                    If acDocLk IsNot Nothing Then
                        acDocLk.Dispose()
                        acDocLk = Nothing
                    End If
                End Try
            End If
        Else
            ' Not activated: a message names the registration app and this assembly, and False is
            ' returned without touching the drawing.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Call TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").")
            Else
                Call TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").")
            End If
            pRet = False

        End If


        Return pRet

    End Function

    ''' <summary>
    ''' The fixed registration name and id for this class; the name also appears in the
    ''' not-activated message above.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"


#Region " CBox-function ENTITY "

    ''' <summary>
    ''' The backing fields hold these defaults: an empty layer with the layer change on, color and
    ''' linetype "byLayer", lineweight ByLayer, and the other changes off.
    ''' </summary>
    Dim pEntLayer As String = ""
    Dim pEntLayerChange As Boolean = True

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Style", "IDE1006:Benennungsstile", Justification:="<Ausstehend>")> <ComponentModel.Browsable(True), ComponentModel.DefaultValue(""),
     ComponentModel.DisplayName("Layer-Name"),
     ComponentModel.Description("Name of the layer to et the object to." & vbCrLf &
                                  "Name des Layers, auf den die Objekte gesetzt werden sollen."),
    ComponentModel.Category("Function-Details")>
    Public Property EntLayer() As String
        Get
            Return pEntLayer
        End Get
        Set(ByVal value As String)
            ' Blank or whitespace input is stored as an empty string, which executeFunction
            ' rejects while the layer change is on.
            If value.Trim.Length = 0 Then
                pEntLayer = value.Trim
            ElseIf Not value.Trim.IndexOfAny(CType(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES, Char())) < 0 Then
                'Not allowed chars:
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    ' The name contains invalid characters: the message lists the forbidden set,
                    ' and the previous layer name is kept.
                    MsgBox("Layername enthält nicht zulässige Zeichen (nicht zulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                Else
                    MsgBox("Layername contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                End If
            Else
                ' Stored trimmed, so "  A  " becomes "A"; the trimmed form is what executeFunction
                ' compares with entity layers.
                pEntLayer = value.Trim
            End If
        End Set
    End Property

    <ComponentModel.Browsable(True), ComponentModel.DefaultValue(True),
     ComponentModel.DisplayName("Layer-Name CHANGE"),
     ComponentModel.Description("If layername should be changed." & vbCrLf &
                                  "Ob Layername aktualisiert werdens soll."),
    ComponentModel.Category("Function-Details")>
    Public Property EntLayerChange() As Boolean
        Get
            Return pEntLayerChange
        End Get
        Set(ByVal value As Boolean)
            pEntLayerChange = value
        End Set
    End Property


    ''' <summary>
    ''' The color is kept as a string; EntColor converts it on every get and set, and EntColorStr
    ''' exposes it raw.
    ''' </summary>
    Dim pEntColorStr As String = "byLayer"
    Dim pEntColorChange As Boolean = False
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Style", "IDE1006:Benennungsstile", Justification:="<Ausstehend>")> <Xml.Serialization.XmlIgnore(),
     ComponentModel.Browsable(True),
     ComponentModel.DisplayName("Ent-Color"),
     ComponentModel.Description("Color which should be assigned to the objects." & vbCrLf &
                                  "Farbe, die den Objekten zugewiesen werden soll."),
     ComponentModel.Category("Function-Details"),
     ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.AcColorConverter), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property EntColor() As acCol.Color
        Get
            ' Converted from the string on every read, so no Color object is kept between calls.
            Return CBoxToolsCAD.CBoxTypeConverters.ColorStrToColor(pEntColorStr)
        End Get
        Set(ByVal value As acCol.Color)
            ' Stores the string form of the picked color, which is what gets persisted and read
            ' back by the getter.
            pEntColorStr = CBoxToolsCAD.CBoxTypeConverters.ColorToColorStr(value)
        End Set
    End Property

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Style", "IDE1006:Benennungsstile", Justification:="<Ausstehend>")> <ComponentModel.Browsable(False)>
    Public Property EntColorStr() As String
        Get
            ' Hidden from the grid; this string form is the member that carries the color through
            ' serialization.
            Return pEntColorStr
        End Get
        Set(ByVal value As String)
            ' Assigned as given, with no conversion or validation; a string the converter cannot
            ' read only shows up when EntColor is next read.
            pEntColorStr = value
        End Set
    End Property


    <ComponentModel.Browsable(True), ComponentModel.DefaultValue(False),
     ComponentModel.DisplayName("Ent-Color CHANGE"),
     ComponentModel.Description("If color should be changed." & vbCrLf &
                                  "Ob Farbe aktualisiert werdens soll."),
    ComponentModel.Category("Function-Details")>
    Public Property EntColorChange() As Boolean
        Get
            Return pEntColorChange
        End Get
        Set(ByVal value As Boolean)
            pEntColorChange = value
        End Set
    End Property


    ''' <summary>
    ''' Backing fields for the lineweight and linetype settings and their change flags, read
    ''' directly by executeFunction.
    ''' </summary>
    Dim pEntLineWeight As LineWeight = LineWeight.ByLayer
    Dim pEntLineWeightChange As Boolean = False

    Dim pEntLineTypeName As String = "byLayer"
    Dim pEntLineTypeChange As Boolean = False

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Style", "IDE1006:Benennungsstile", Justification:="<Ausstehend>")> <ComponentModel.Browsable(True), ComponentModel.DefaultValue("byLayer"), ComponentModel.DisplayName("Ent-Linetype"), ComponentModel.Description("Name of the linetype to be assigned to the entities, if the linetype does not exist in the drawing it will be created with 'byLayer'."), ComponentModel.Category("Function-Details"),
     ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.AcLineTypeConverter), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property EntLinetypeName() As String
        Get
            Return pEntLineTypeName
        End Get
        Set(ByVal value As String)
            ' Linetype names are checked against their own list of forbidden characters, held here
            ' rather than the shared list used for layer names.
            Dim disallowedChar = "\/|:;""'=*?<>"
            ' Blank or whitespace input is stored as an empty string.
            If value.Trim.Length = 0 Then
                pEntLineTypeName = value.Trim
            ElseIf Not value.Trim.IndexOfAny(CType(disallowedChar, Char())) < 0 Then
                'Not allowed chars:
                MsgBox("Linetype-Name contains invalid characters (not allowed: '" & disallowedChar & "')." & vbCrLf & "Linientyp-Name enthält ungültige Zeichen.")
            Else
                ' Stored trimmed; a rejected name leaves the previous value in place.
                pEntLineTypeName = value.Trim
            End If
        End Set
    End Property


    <ComponentModel.Browsable(True), ComponentModel.DefaultValue(False),
     ComponentModel.DisplayName("Ent-Linetype CHANGE"),
     ComponentModel.Description("If linetype should be changed." & vbCrLf &
                                  "Ob Linientyp aktualisiert werdens soll."),
    ComponentModel.Category("Function-Details")>
    Public Property EntLinetypeChange() As Boolean
        Get
            Return pEntLineTypeChange
        End Get
        Set(ByVal value As Boolean)
            pEntLineTypeChange = value
        End Set
    End Property


    <System.Diagnostics.CodeAnalysis.SuppressMessage("Style", "IDE1006:Benennungsstile", Justification:="<Ausstehend>"), ComponentModel.Browsable(True),
     ComponentModel.DisplayName("Ent-Lineweight"),
     ComponentModel.Description("Entity-Lineweight to be assigned to selected objects." & vbCrLf &
                                  "Linienstärke die den gewählten Elementen zugewiesen werden soll."),
     ComponentModel.Category("Function-Details"),
    ComponentModel.TypeConverter(GetType(CBoxToolsCAD.CBoxTypeConverters.AcLineweightConverter))>
    Public Property EntLineweight() As LineWeight
        Get
            Return pEntLineWeight
        End Get
        Set(ByVal value As LineWeight)
            ' Stored as given; the type converter on this property limits what the grid offers.
            pEntLineWeight = value
        End Set
    End Property

    <ComponentModel.Browsable(True), ComponentModel.DefaultValue(False),
     ComponentModel.DisplayName("Ent-Lineweight CHANGE"),
     ComponentModel.Description("If lineweight should be changed." & vbCrLf &
                                  "Ob Linienstärke aktualisiert werdens soll."),
    ComponentModel.Category("Function-Details")>
    Public Property EntLineweightChange() As Boolean
        Get
            Return pEntLineWeightChange
        End Get
        Set(ByVal value As Boolean)
            pEntLineWeightChange = value
        End Set
    End Property


#End Region


End Class

''' <summary>
''' Creates a text style in an AutoCAD drawing and can make it the drawing's current style, as one
''' selectable function derived from CBoxBase whose overridden properties supply localized labels
''' and help text. executeFunction first rejects a blank name, then locks the document, opens one
''' transaction and asks importSymbTableFromTemplate for a style of that name. When no usable id
''' comes back, it clones the current text style under the new name instead. The two property-grid
''' properties write pTextstyleName and pTextstyleActivate, which executeFunction reads when it
''' runs.
''' </summary>
<System.Serializable()> _
Public Class AcScriptObjects_CreateTextstyle
    Inherits CBoxBase

    ''' <summary>
    ''' Name of the style to create. The TextstyleName setter stores it trimmed and only when it
    ''' contains none of the characters in DisallowedCharForNAMES.
    ''' </summary>
    Private pTextstyleName As String = "TextStyle1"
    ''' <summary>
    ''' When True, executeFunction makes the created or imported style the drawing's current text
    ''' style. CommandAutoFinalize is the property that writes it.
    ''' </summary>
    Private pTextstyleActivate As Boolean = True

#Region "Class-Properties"
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Any language code beginning with DE, in any letter case (for example "de"), selects
            ' the German text, and every other code falls back to English. The same test picks the
            ' language everywhere in these classes.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Erstellen - Textstil"
            Else
                Return "Create - Textstyle"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine &
                       "Erstellen eines neuen Textstils, Details des neuen Textstils werden (wenn vorhanden) aus der Vorlage importiert."
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine &
                       "Create a new Textstyle, properties of the textstyle will be imported from the template (if a textstyle with that name does exist in the template)."
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(CBoxBase.LanguageCodeAsInt)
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
                Return "Erstellen - Textstil"
            Else
                Return "Create - Textstyle"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The empty append produces a blank line between the summary and the template explanation.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strLong As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            strLong = "Diese Funktion erstellt einen neuen Textstil und macht diesen optional zum aktiven Textstil."
            strLong &= vbNewLine & ""
            strLong &= vbNewLine & "Ist ein Textstil mit diesem Namen in der CBox-Vorlagedatei enthalten, werden die Eigenschaften von der Vorlage importiert und verwendet, anderenfalls wird der Textstil mit Standareigenschaften erstellt (Kopie des aktuellen Textstils)."
        Else
            strLong = "This function creates a new textstyle and activates it optionally."
            strLong &= vbNewLine & ""
            strLong &= vbNewLine & "If the CBox-Template contains a textstyle with that name the properties will be used from the template, otherwise the textstyle will be created with default settings (copy of the current textstyle)."
        End If
        Return strLong
    End Function
#End Region

#Region "CBoxModul initialisation features"
    ''' <summary>
    ''' No setup is needed here, because the Try body cannot fail, so this always returns True.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim blnReturn As Boolean = False
        Try
            blnReturn = True
        Catch ex As Exception
        End Try

        Return blnReturn
    End Function

#Region "Main-Function"
    ''' <summary>
    ''' Returns False when the name is blank or when an exception is raised inside the Try.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim ret As Boolean = True

        ' The name is trimmed again here, so a whitespace-only name counts as empty and the
        ' drawing is never touched.
        If ret AndAlso String.IsNullOrEmpty(pTextstyleName.Trim) Then
            ret = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & "Kein Textstilname angegeben, Funktion abgebrochen.", True, False, True)
            Else
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & "No textstyle-name defined, function cancelled.", True, False, True)
            End If
        End If

        'Start accessing elements of the AcadDoc here...
        If ret Then
            Dim objDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim acTransact As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Try
                ' The lock is needed to write to the database from outside a command running in
                ' this document. Finally releases the transaction first and then the lock.
                objDocLock = AcadDoc.LockDocument()
                acTransact = AcadDoc.Database.TransactionManager.StartTransaction
                ' An invalid or erased id means the template gave no usable record, and that
                ' triggers the clone fallback below.
                Dim tstId As Autodesk.AutoCAD.DatabaseServices.ObjectId = CBoxToolsCAD.importSymbTableFromTemplate(pTextstyleName, "TextStyleTableID", AcadDoc.Database, acTransact, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgError)
                If Not tstId.IsValid OrElse tstId.IsErased Then
                    Dim opTst As Autodesk.AutoCAD.DatabaseServices.TextStyleTableRecord = acTransact.GetObject(AcadDoc.Database.Textstyle, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    ' Clone returns a copy of the current style's record that is not yet in the
                    ' database. The new style therefore starts with the current style's settings
                    ' under the new name.
                    Dim tr As Autodesk.AutoCAD.DatabaseServices.TextStyleTableRecord = opTst.Clone
                    tr.Name = pTextstyleName
                    Dim tt As Autodesk.AutoCAD.DatabaseServices.TextStyleTable = acTransact.GetObject(AcadDoc.Database.TextStyleTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    ' Adding the record to the table, opened for write, gives it an id.
                    ' AddNewlyCreatedDBObject then ties it to the transaction, so a commit keeps
                    ' it and an abort discards it.
                    tstId = tt.Add(tr)
                    acTransact.AddNewlyCreatedDBObject(tr, True)
                End If
                If tstId.IsValid Then
                    If pTextstyleActivate Then AcadDoc.Database.Textstyle = tstId
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating textstyle / Fehler beim Anlegen des Textstils.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrorFatal, False, Nothing)
                    ret = False
                End If
                ' Without Commit, disposing the transaction in Finally would roll back both the
                ' new record and the change of current style.
                If acTransact IsNot Nothing Then acTransact.Commit()
                ret = True
            Catch ex As Exception
                ' An exception reaches this point before Commit, so the transaction is disposed
                ' uncommitted and the drawing keeps its previous state.
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating textstyle: / Fehler beim Erstellen eines Textstils: " & vbNewLine & pTextstyleName, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrorFatal, False, Nothing)
                ret = False
            Finally
                If acTransact IsNot Nothing Then
                    acTransact.Dispose()
                    acTransact = Nothing
                End If
                If objDocLock IsNot Nothing Then
                    objDocLock.Dispose()
                    objDocLock = Nothing
                End If
            End Try
        End If

        Return ret
    End Function

#End Region
#End Region

#Region "Optional Function Parameter-collection"
    <System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue(""), System.ComponentModel.DisplayName("Textstyle-Name"), System.ComponentModel.Description("Name of the textstyle to create / Name des zu erstellenden Textstils."), System.ComponentModel.Category("Function-Details")>
    Public Property TextstyleName() As String
        Get
            Return pTextstyleName
        End Get
        Set(ByVal value As String)
            ' IndexOfAny returns -1 when no disallowed character occurs. Any other result shows a
            ' message box and keeps the previous name. A name that passes is stored trimmed, so "
            ' Notes " becomes "Notes".
            If Not value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) < 0 Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Textstil-Name enthält nicht zulässige Zeichen (nicht zulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                Else
                    MsgBox("Textstyle-Name contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                End If
            Else
                pTextstyleName = value.Trim
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue(True), System.ComponentModel.DisplayName("Textstyle activate"), System.ComponentModel.Description("Make textstyle to the active one / Textstil zum aktuellen Textstil machen."), System.ComponentModel.Category("Function-Details")>
    Public Property CommandAutoFinalize() As Boolean
        Get
            Return pTextstyleActivate
        End Get
        Set(ByVal value As Boolean)
            pTextstyleActivate = value
        End Set
    End Property
#End Region
End Class

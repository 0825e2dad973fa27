''' <summary>
''' Erases the entities found by a layer-name filter, optionally outside model space as well, and
''' reports how many it erased. executeFunction turns the user's ';'-separated pattern list into
''' commas, locks the document, opens a transaction and passes the pattern and pModelspaceOnly to
''' getSelectionSet. It opens each id that is still valid for write and erases it. The transaction
''' is committed only after the whole loop, so the erasures take effect together or not at all.
''' LayerName and ModelspaceOnly are the property-grid inputs behind the two fields.
''' </summary>
<System.Serializable()> _
Public Class AcScriptObjects_DelByLayer
    Inherits CBoxBase

    ''' <summary>
    ''' Layer filter as typed by the user. It may hold several patterns separated by ';' and the
    ''' wildcards '?' and '*'. A blank value makes executeFunction report an error and change
    ''' nothing.
    ''' </summary>
    Private pLayerName As String = ""
    ''' <summary>
    ''' Passed straight to getSelectionSet. The ModelspaceOnly description says True limits the
    ''' search to model space and False includes layout entities.
    ''' </summary>
    Private pModelspaceOnly As Boolean = True


#Region "Class-Properties"
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Löschen nach Layerfilter."
            Else
                Return "Erase objects by layerfilter."
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine &
                       "Löscht alle Elemente entsprechend Layerfilter."
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine &
                       "Erase all objects matching to the layer-filter."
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
                Return "Löschen nach Layerfilter."
            Else
                Return "Erase objects by layerfilter."
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strLong As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            strLong = "Diese Funktion löscht alle Elemente, welche mit dem Layerfilter übereinstimmen."
            strLong &= vbNewLine & "Es werden nur Elemente auf Modellbereich gesucht, optional durch Layouts, jedoch nicht rekursiv durch Blockdefinitionen."
            strLong &= vbNewLine & ""
            strLong &= vbNewLine & "Dieser Filter für Layernamen können einfache Namen sein, bei Mehrfachangaben sollten diese durch ';' getrennt sein (bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden."
        Else
            strLong = "This function starts a command by sending it to the commandline (or a LISP-Statement)."
            strLong &= vbNewLine & "Objects will only be searched in model-space, optionally in layouts; but entities within block-definitions will not be erased."
            strLong &= vbNewLine & ""
            strLong &= vbNewLine & "This filter for layernames can have single names as well as multiple names separated by ';' and can also contain wild-char ';' and '?'."
        End If
        Return strLong
    End Function
#End Region

#Region "CBoxModul initialisation features"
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
    ''' Returns True after a committed run, even when nothing matched. Returns False for a blank
    ''' filter or any exception.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim ret As Boolean = True

        Dim actransact As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim objDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Try
            ' A filter of Nothing would throw on Trim and end in the Catch branch with the general
            ' erase error, not the missing-name message.
            If pLayerName.Trim.Length > 0 Then
                Dim intObjDeleted As Integer = 0
                ' Semicolons become commas, so "Dim*;Hatch" turns into "Dim*,Hatch". In AutoCAD
                ' wildcard patterns a comma separates alternatives, so one selection covers every
                ' listed layer. Trim only strips the ends, so a space typed after ';' stays part
                ' of the next pattern.
                Dim strLayerfilter As String = pLayerName.Trim.Replace(";", ",")
                ' The document is locked before the transaction starts. Finally disposes them in
                ' reverse order.
                objDocLock = AcadDoc.LockDocument()
                actransact = AcadDoc.Database.TransactionManager.StartTransaction
                Dim sset As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDoc.Editor,
                    strLayerfilter, pModelspaceOnly, False, "")
                ' A null selection set or an empty id array skips straight to the commit, and the
                ' reported count is zero.
                If Not sset Is Nothing Then
                    If sset.GetObjectIds.Length > 0 Then
                        For Each obj As Autodesk.AutoCAD.DatabaseServices.ObjectId In sset.GetObjectIds
                            ' Ids that are invalid or already erased are skipped and not counted,
                            ' so the reported number equals the entities this call erased.
                            If obj.IsValid AndAlso Not obj.IsErased Then
                                ' Erase needs the object open for write. The erasure stays pending
                                ' in the transaction until Commit.
                                Dim dbObj As Autodesk.AutoCAD.DatabaseServices.DBObject = actransact.GetObject(obj, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                                dbObj.Erase()
                                intObjDeleted += 1
                            End If
                        Next
                    End If
                End If
                ' An exception anywhere before this line leaves the transaction uncommitted, so
                ' disposing it in Finally undoes every erasure made so far.
                actransact.Commit()
                ret = True
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Objekte gelöscht: " & intObjDeleted.ToString, True, False, True)
                Else
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Objects erased: " & intObjDeleted.ToString, True, False, True)
                End If
            Else
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein (gültiger) Layernamen angegeben, Funktion abgebrochen.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrorFatal, False, Nothing)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No (valid) layername defined, function cancelled.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrorFatal, False, Nothing)
                End If
                ret = False
            End If
        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Löschen von Objekten.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrorFatal, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error erasing objects.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrorFatal, False, Nothing)
            End If
            ret = False
        Finally
            ' Runs on every path. On a transaction that was not committed, Dispose discards its
            ' pending changes.
            If actransact IsNot Nothing Then actransact.Dispose()
            If objDocLock IsNot Nothing Then objDocLock.Dispose()
        End Try

        Return ret
    End Function

#End Region
#End Region

#Region "Optional Function Parameter-collection"
    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Layername"), System.ComponentModel.Description("Layername (wildchar '?' and '*' allowed, multiple layernames can be defined-separated by semicolon ';'." & vbNewLine & "Layernamenfilter, Wildchar '?' sowie '*' zulässig, Mehrfachangaben durch ';' getrennt."), System.ComponentModel.Category("Function-Details")>
    Public Property LayerName() As String
        Get
            Return pLayerName
        End Get
        Set(ByVal Value As String)
            ' Stored as given. Trimming and the conversion of ';' to ',' happen only in
            ' executeFunction.
            pLayerName = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Modelspace only"), System.ComponentModel.Description("TRUE if only modelspace entities should be erased, FALSE if modelspace- and layout-entities should be erased." & vbNewLine & "TRUE wenn nur Modellbereich durchsucht werden sollte, bei FALSE werden auch Elemente in Layouts/Papierbereiche gelöscht."), System.ComponentModel.Category("Function-Details")>
    Public Property ModelspaceOnly() As Boolean
        Get
            Return pModelspaceOnly
        End Get
        Set(ByVal Value As Boolean)
            pModelspaceOnly = Value
        End Set
    End Property
#End Region
End Class

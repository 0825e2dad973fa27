' Renames one attribute tag across block definitions and their insertions, as a script item built
' on CBoxBase. The block filter and the old and new tags live in three private fields, which are
' edited through the annotated properties at the end. executeFunction first validates these
' fields. It then locks the document, opens one transaction and collects the matching block
' references. It retags matching AttributeDefinitions once per block name and matching
' AttributeReferences on every insertion, then commits. All user-facing text switches between
' German and English depending on whether LanguageCodeShort starts with "DE".
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports CBox_BASE
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools_Ext

Imports TORTERIO.TORTERIOTools.Extensions
Imports TORTERIO.TORTERIOTools.Diverses

''' <summary>
''' Marked Serializable; the three private fields are instance state and are therefore part of what
''' gets serialized.
''' </summary>
<System.Serializable()> Public Class AcScriptObjects_RenameAttributes
    Inherits CBoxBase
#Region "function-specific variables"
    ''' <summary>
    ''' executeFunction turns every ';' into ',' before handing this to the selection helper, so
    ''' either separator reaches the helper as a comma. An empty value stops execution with a
    ''' message.
    ''' </summary>
    Private pSearchBlkName As String = ""       ' single name or comma separated names (string collection perhaps later)
    ''' <summary>
    ''' Matched case-insensitively, with both sides lowered, against definition and reference tags;
    ''' an empty value stops execution.
    ''' </summary>
    Private pAttTag_Old As String = ""      ' attribute tag to rename (old)
    ''' <summary>
    ''' Written exactly as given, with no trimming or case change.
    ''' </summary>
    Private pAttTag_New As String = ""      ' attribute tag to rename (new)
#End Region

#Region "custom function properties"
    Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Any short code beginning with "de" in any case selects German; every other code,
            ' including an empty one, selects English.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute umbenennen"
            Else
                Return "Rename attributes"
            End If
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' Prefixes the group name and a line break to the one-line description.
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Attribute in bestehenden Blockeinfügungen/Blockdefinitionen umbenennen"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Rename attributes within existing block-insertions/-definitions."
            End If
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group name comes from a table indexed by the integer language code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCKATT(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute umbenennen"
            Else
                Return "Rename attributes"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the help text line by line; each doubled vbCrLf leaves a blank line between
    ''' paragraphs.
    ''' </summary>
    Overrides Function AcScriptItemDescriptionsLong() As String
        Dim mText As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            mText = "Diese Funktion benennt Attribute in Blöcken (Blockdefinitionen und Blockeinfügungen) um."
            mText &= vbCrLf
            mText &= vbCrLf & "Es wird nach Blöcken entsprechend des Filters gesucht. Diese Filter können einfache Namen sein, bei Mehrfachangaben sollten diese durch ';' getrennt sein (bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden."
            mText &= vbCrLf
            mText &= vbCrLf & "Es werden alle Blockeinfügungen durchgegangen und nach Attributen lt. ATTRIBUT-OLD gesucht"
            mText &= vbCrLf & "und, wenn gefunden, wird das Attribute entsprechend umbenannt."
            mText &= vbCrLf
            mText &= vbCrLf & "Sollte ein Attribute mit dem neuen Namen schon existieren, dann wird nicht umbenannt."

        Else
            mText = "This function renames an attribute (within block-insertions as well as within block-definitions)"
            mText &= vbCrLf
            mText &= vbCrLf & "It will search for block-insertions defined by a filter. This filter can have single names as well as multiple names separated by ';' and can also contain wild-char ';' and '?'."
            mText &= vbCrLf
            mText &= vbCrLf & "The selected block-insertions will be scanned for an attribute with the name = Attributename-OLD"
            mText &= vbCrLf & "if such an attribute is found it's renamed to the new name."
            mText &= vbCrLf
            mText &= vbCrLf & "If an attribute with the new name already exists, nothing will be renamed."
        End If
        Return mText
    End Function

    ''' <summary>
    ''' Returns True: the only statement in the Try is an assignment, so the Catch path that would
    ''' leave False is not reached.
    ''' </summary>
    Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim mReturnBoolean As Boolean = False
        Try
            ' here we can define everything we want, if something is wrong:
            mReturnBoolean = True

        Catch ex As Exception
        End Try
        Return mReturnBoolean
    End Function

    ''' <summary>
    ''' Returns True only if all four input checks pass and the transaction commits; otherwise it
    ''' returns False after posting a message.
    ''' </summary>
    Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean

        Dim mRet As Boolean = True
        ' Each check is guarded by mRet, so only the first failing check posts a message. For
        ' example, with an empty block name and an empty old tag, only the missing-blockname
        ' message appears.
        If mRet AndAlso String.IsNullOrEmpty(pSearchBlkName) Then
            mRet = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Blockname angegeben, Funktion abgebrochen.")
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No blockname defined, function cancelled.")
            End If
        End If
        If mRet AndAlso String.IsNullOrEmpty(pAttTag_Old) Then
            mRet = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Attributsbezeichnung-ALT angegeben, Funktion abgebrochen.")
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No attributename-old defined, function cancelled.")
            End If
        End If
        If mRet AndAlso String.IsNullOrEmpty(pAttTag_New) Then
            mRet = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Attributsbezeichnung-NEU angegeben, Funktion abgebrochen.")
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No attributename-new defined, function cancelled.")
            End If
        End If
        ' Both tags are compared after Trim and ToUpper, so "Tag1 " and "TAG1" count as equal and
        ' are rejected. The renaming loops below compare without trimming.
        If mRet AndAlso pAttTag_New.Trim.ToUpper = pAttTag_Old.Trim.ToUpper Then
            mRet = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Attributsbezeichnung-ALT und -NEU dürfen nicht gleich sein, Funktion abgebrochen.")
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Attributename-OLD and -NEW can't be equal, function cancelled.")
            End If
        End If

        If mRet Then
            Dim mTrans As Transaction = Nothing
            Dim mDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Try
                ' The lock is taken before the transaction starts; Finally disposes them in the
                ' reverse order.
                mDocLock = AcadDoc.LockDocument
                mTrans = AcadDoc.Database.TransactionManager.StartTransaction

                ''''''''''
                'get the attdefblockref's 
                Dim mblkself_DBObjColl As DBObjectCollection = Nothing
                ' An example of the separator conversion: "PUMP;VALVE*" reaches the helper as
                ' "PUMP,VALVE*".
                Dim mblkself_Objectids As ObjectIdCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, mTrans, pSearchBlkName.Replace(";", ","), "*", False, False, "")
                mblkself_DBObjColl = New DBObjectCollection
                For Each mObjID As ObjectId In mblkself_Objectids
                    ' Every selected object is opened ForWrite inside the transaction and stays
                    ' open until the transaction is committed or disposed.
                    mblkself_DBObjColl.Add(mTrans.GetObject(mObjID, OpenMode.ForWrite))
                Next

                If Not mblkself_DBObjColl Is Nothing AndAlso mblkself_DBObjColl.Count > 0 Then
                    ' Records the block names whose definitions have been handled, so a definition
                    ' is retagged once even when it has many insertions.
                    Dim mProcessedBlocks As New System.Collections.Specialized.StringCollection()
                    ' Elements are typed as Entity; anything that is not a BlockReference falls
                    ' through to the empty Else branch.
                    For Each mDBObj As Entity In mblkself_DBObjColl
                        If TypeOf mDBObj Is BlockReference Then
                            Dim mBlkRef As BlockReference = mDBObj
                            ' The definition record is fetched ForWrite for every reference,
                            ' including references whose name was already processed.
                            Dim mDefBlockTableRecord As BlockTableRecord = getBlockDef(mTrans, mBlkRef, OpenMode.ForWrite, True)
                            Dim mDefBlockTableRecordProcessed As Boolean = False

                            ' check for attributes in current blocks AttributeDefinitions
                            If Not mProcessedBlocks.Contains(mBlkRef.Name) Then
                                For Each mEnAttDefID As Autodesk.AutoCAD.DatabaseServices.ObjectId In mDefBlockTableRecord
                                    Dim mEnAttDef As Entity = mTrans.GetObject(mEnAttDefID, OpenMode.ForRead)
                                    If TypeOf mEnAttDef Is AttributeDefinition Then
                                        Dim mAttDef As AttributeDefinition = mEnAttDef
                                        ' Comparison lowers both sides, so a definition tag of
                                        ' "OLDTAG" matches an old tag of "oldtag".
                                        If mAttDef.Tag.ToLower = pAttTag_Old.ToLower Then
                                            'Rename attributedefinition
                                            Dim mAttDefModify As AttributeDefinition = mTrans.GetObject(mAttDef.ObjectId, OpenMode.ForWrite)
                                            mAttDefModify.Tag = pAttTag_New
                                        End If
                                    End If
                                Next
                                ' The name is added only after the whole definition has been
                                ' scanned, so the next reference with the same name skips straight
                                ' to its own attributes.
                                mProcessedBlocks.Add(mBlkRef.Name)
                            End If

                            ' check all attributes within blocks and change tag
                            For Each mAttRefID As Autodesk.AutoCAD.DatabaseServices.ObjectId In mBlkRef.AttributeCollection
                                ' Opened ForRead for the comparison and reopened ForWrite only
                                ' when the tag matches.
                                Dim mAttributeReference As AttributeReference = mTrans.GetObject(mAttRefID, OpenMode.ForRead)
                                If mAttributeReference.Tag.ToLower = pAttTag_Old.ToLower Then
                                    'Rename attributeReference
                                    Dim mAttributeReferenceModify As AttributeReference = mTrans.GetObject(mAttRefID, OpenMode.ForWrite)
                                    mAttributeReferenceModify.Tag = pAttTag_New
                                End If
                            Next
                        Else
                            'do nothing, just for reminder that something else than an attdefblockref must be handled too
                        End If
                    Next
                End If

                ' commit
                mTrans.Commit()
                ' Reached only after Commit succeeds; an exception at any earlier step jumps to
                ' the Catch block.
                mRet = True
            Catch ex As Exception
                ' On failure Commit is skipped, so disposing the transaction in Finally discards
                ' every tag change made in this run.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Bearbeiten des Attributs.", ex)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error modifying attribute.", ex)
                End If
                ' The exception text goes to the message list together with the localized summary.
                mRet = False
            Finally
                ' Finally runs on both success and failure; the null checks cover an exception
                ' thrown before the lock or the transaction was assigned.
                If Not mTrans Is Nothing Then
                    mTrans.Dispose()
                End If
                If Not mDocLock Is Nothing Then
                    mDocLock.Dispose()
                End If
            End Try
        End If
        ' Still True only if validation passed and the commit completed.
        Return mRet
    End Function

#End Region

#Region "function-specific properties"
    ''' <summary>
    ''' In the property grid, DisplayName sets the label and Description shows the English and
    ''' German help joined by a line break. Category groups all three settings together.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Blockname")> _
    <System.ComponentModel.Description("Name of blocks to edit (multiple names allowed, separated by ';', wildchar allowed)" & vbCrLf & _
                                       "Name des zu bearbeitenden Blockes (Mehrfachangaben zulässig, durch ';' getrennt, Wildchar möglich)")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property SearchBlkName() As String
        Get
            ' Returns the raw text; separator conversion happens only in executeFunction.
            Return pSearchBlkName
        End Get
        Set(ByVal value As String)
            pSearchBlkName = value
        End Set
    End Property

    ''' <summary>
    ''' Property-grid entry for the tag to look for; compared case-insensitively at run time.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Attributename-OLD")> _
    <System.ComponentModel.Description("Name of the attribute to be renamed / Name des Attributs, das umzubenennen ist")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property AttTag_old() As String
        Get
            Return pAttTag_Old
        End Get
        Set(ByVal value As String)
            pAttTag_Old = value
        End Set
    End Property

    ''' <summary>
    ''' Property-grid entry for the replacement tag; it is stored and applied verbatim.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Attributename-NEW")> _
    <System.ComponentModel.Description("New name for the attribute / Neuer Name des Attributs")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property AttTag_New() As String
        Get
            Return pAttTag_New
        End Get
        Set(ByVal value As String)
            pAttTag_New = value
        End Set
    End Property

#End Region


End Class

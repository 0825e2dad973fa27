' Lets the user pick blocks or attributes one at a time and sets matching attributes to a
' configured visible or invisible state, limited to blocks whose name passes a filter.
' executeFunction locks the document and prompts repeatedly until a prompt does not return OK. For
' each pick it opens a transaction, finds the owning BlockReference, checks its name against
' BlkNameFilter and passes each candidate attribute to chgVisibility. chgVisibility tests the tag
' against AttTag and writes Invisible only when the state differs. The three settings are backing
' fields for property-grid properties and are read fresh on every pick.
Imports CBox_BASE
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn


<Serializable>
Public Class AcScriptObjects_AttributeChangeVisibility
    Inherits CBoxBase

    ''' <summary>
    ''' Semicolon-separated block name patterns; the default "*" lets every block through the Like
    ''' test in executeFunction.
    ''' </summary>
    Private pBlkNameFilter As String = "*"
    ''' <summary>
    ''' A single tag pattern, unlike the block filter it is not split on ';'.
    ''' </summary>
    Private pAttTag As String = "*"
    ''' <summary>
    ''' Target state: True makes attributes visible (Invisible = False), False hides them.
    ''' </summary>
    Private pAttNewAttVisibleState As Boolean = True

#Region "overwritten properties and functions"
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Any language code beginning with "DE", in any letter case, selects German text;
            ' every other language gets English.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute Sichtbarkeit steuern (manuelle Auswahl)"
            Else
                Return "Change visibility of attribute (manual selection)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Sichtbarkeit eines Attribut manuell steuern (sichtbar oder unsichtbar schalten für manuell gewählte Blöcke)"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Change visibility of attribute manually (switch to visible or invisible for blocks manually selected)"
            End If
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group label comes from a shared constant looked up with the integer language
            ' code, so it follows the same language setting as the other texts.
            Return TORTERIO.CBox.CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCKATT(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute Sichtbarkeit steuern (manuelle Auswahl)"
            Else
                Return "Change visibility of attribute (manual selection)"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        ' Built by concatenation so each paragraph starts on its own line when shown to the user.
        Dim myDescriptionsLong As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            myDescriptionsLong = "Diese Funktion stellt die Sichtbarkeit eines Attributs auf JA oder NEIN."
            myDescriptionsLong &= vbNewLine & "Die Objektauswahl findet hier MANUELL (durch anklicken) statt!"
            myDescriptionsLong &= vbNewLine
            myDescriptionsLong &= vbNewLine & "Nur Blöcke gemäß dem Blocknamenfilter werden akzeptiert. Diese Filter können einfache Namen sein, bei Mehrfachangaben sollten diese durch ';' getrennt sein (bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden."
            myDescriptionsLong &= vbNewLine & "Wird das Attribut lt. Namensangabe darin gefunden, wird die Sichtbarkeit entsprechend geschaltet."
        Else
            myDescriptionsLong = "This function sets the visibility of an attribute to YES or NO."
            myDescriptionsLong &= vbNewLine & "The object selection has to be done MANUALLY."
            myDescriptionsLong &= vbNewLine
            myDescriptionsLong &= vbNewLine & "Only blocks will be accepted which are matching the filter. This filter can have single names as well as multiple names separated by ';' and can also contain wild-char ';' and '?'."
            myDescriptionsLong &= vbNewLine & "If an attribut with the defined name exist the visibility of that attribute will be set."
        End If
        Return myDescriptionsLong
    End Function

    ''' <summary>
    ''' Reports success without loading anything; the Try body cannot throw, so this returns True.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim myOK As Boolean = False
        Try
            ' load data 
            myOK = True
        Catch ex As Exception
            ' nope
        End Try
        Return myOK
    End Function

    ''' <summary>
    ''' Returns False only when an exception escapes the pick loop; ending the loop by cancelling
    ''' the prompt returns True.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim myOK As Boolean = True
        Dim AcEditor As Editor = Nothing
        Dim acDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim acT As Transaction = Nothing
        Dim myPromptMsg As String
        Dim myPromptNestResult As PromptNestedEntityResult
        Dim myTransactionObjectOpend As Boolean
        Dim myBlkRefId As ObjectId
        Dim myBlkRefDBObject As DBObject
        Dim myBlkRef As BlockReference
        Dim myBlkName As String
        Dim myNameMatch As Boolean
        Dim myPromptInsertChoosedObj As DBObject
        Dim myChoosedAttRef As AttributeReference

        Try
            ' basis definitionen 
            AcEditor = AcadDoc.Editor
            ' The lock is held for the whole pick loop, because each pick may write to the
            ' database, and it is released in Finally.
            acDocLock = AcadDoc.LockDocument()
            Do While True
                ' get block to change
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    myPromptMsg = "Block oder Attribut wählen: "
                Else
                    myPromptMsg = "Select Block or Attribute: "
                End If
                ' GetNestedEntity returns the innermost entity under the cursor, so clicking an
                ' attribute yields the AttributeReference itself, while clicking block geometry
                ' yields an entity inside the definition plus its container chain.
                myPromptNestResult = AcEditor.GetNestedEntity(vbNewLine & myPromptMsg)

                If Not myPromptNestResult Is Nothing AndAlso myPromptNestResult.Status = PromptStatus.OK Then
                    ' new transaction
                    acT = AcadDoc.Database.TransactionManager.StartTransaction()

                    ' Reset for each pick, so an earlier pick cannot make this transaction commit.
                    myTransactionObjectOpend = False
                    myBlkRefId = ObjectId.Null

                    ' get the selected object to check if it is a block
                    myBlkRefDBObject = acT.GetObject(myPromptNestResult.ObjectId, OpenMode.ForRead)

                    ' get ID of owner / BlockReference
                    If TypeOf myBlkRefDBObject Is AttributeReference Then
                        ' An attribute reference is owned by its block reference, so the owner id
                        ' leads directly to the block.
                        myBlkRefId = CType(myBlkRefDBObject, AttributeReference).OwnerId
                    ElseIf myPromptNestResult.GetContainers.Length > 0 Then
                        ' For geometry inside a block, the first entry of the container chain is
                        ' taken as the block reference to work on.
                        myBlkRefId = myPromptNestResult.GetContainers()(0)
                    Else
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            AcSendMessage(vbNewLine & "Gewähltes Objekt war kein Block und kein Attribut ('" & myBlkRefDBObject.GetType.Name & "').", True, False, True)
                        Else
                            AcSendMessage(vbNewLine & "Selected Object was not a Block and not an Attribute ('" & myBlkRefDBObject.GetType.Name & "').", True, False, True)
                        End If
                        ' A Null id fails the IsValid check below, so this pick changes nothing
                        ' and the loop asks again.
                        myBlkRefId = ObjectId.Null
                    End If

                    ' change att visibility of all att matching 
                    If myBlkRefId.IsValid = True Then
                        ' TryCast yields Nothing when the resolved object is not a BlockReference,
                        ' and the pick is then skipped without a message.
                        myBlkRef = TryCast(acT.GetObject(myBlkRefId, OpenMode.ForRead), BlockReference)

                        If Not myBlkRef Is Nothing Then
                            ' get block name
                            myBlkName = TORTERIOAcTools.getBlockName(acT, myBlkRef, myBlkRef.IsDynamicBlock).ToUpper

                            myNameMatch = False
                            ' If any wildcard occurs, every entry is used as a Like pattern, for
                            ' example "door*;WIN?" becomes "DOOR*" and "WIN?", so "DOOR_A" and
                            ' "WIN1" match. Without wildcards only exact entries match. A space
                            ' after ';' stays part of the entry and blocks matches. A filter set
                            ' to Nothing throws here and ends the run through the Catch.
                            If pBlkNameFilter.Contains("*") OrElse pBlkNameFilter.Contains("?") Then
                                myNameMatch = pBlkNameFilter.ToUpper.Split(";"c).Any(Function(f) myBlkName Like f)
                            Else
                                myNameMatch = pBlkNameFilter.ToUpper.Split(";"c).Contains(myBlkName)
                            End If

                            If myNameMatch Then
                                ' get DOBObject
                                myPromptInsertChoosedObj = acT.GetObject(myPromptNestResult.ObjectId, OpenMode.ForRead)

                                ' Picking an attribute changes only that attribute, if its tag
                                ' matches; picking block geometry applies the change to every
                                ' matching attribute in the block.
                                If TypeOf myPromptInsertChoosedObj Is AttributeReference Then
                                    myChoosedAttRef = TryCast(myPromptInsertChoosedObj, AttributeReference)
                                    ' change visible --> not
                                    If chgVisibility(myChoosedAttRef, Me.pAttNewAttVisibleState) = True Then
                                        myTransactionObjectOpend = True
                                    End If
                                Else
                                    ' change with att-collection 
                                    For Each myAttRefObjId As ObjectId In myBlkRef.AttributeCollection
                                        ' Erased or invalid ids in the collection are skipped,
                                        ' because they cannot be opened normally.
                                        If myAttRefObjId.IsValid AndAlso myAttRefObjId.IsErased = False Then
                                            ' change visible --> not 
                                            myChoosedAttRef = TryCast(acT.GetObject(myAttRefObjId, OpenMode.ForRead), AttributeReference)
                                            If chgVisibility(myChoosedAttRef, Me.pAttNewAttVisibleState) = True Then
                                                myTransactionObjectOpend = True
                                            End If
                                        End If
                                    Next
                                End If
                            Else
                                ' block name does not match to filter
                                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    ' Nothing was written, so the flag stays False and the
                                    ' transaction is discarded without a commit.
                                    AcSendMessage(vbNewLine & "Gewählter Block '" & myBlkName & "' entspricht nicht dem Blocknamen-Filter.", True, False, True)
                                Else
                                    AcSendMessage(vbNewLine & "Selected Block '" & myBlkName & "' does not match BlockNameFilter.", True, False, True)
                                End If
                            End If

                            ' commit Transaction
                            If myTransactionObjectOpend = True Then
                                ' Committed only when at least one attribute changed; an
                                ' uncommitted transaction is rolled back when it is disposed.
                                acT.Commit()
                            End If

                        End If

                    End If ' if BlockReference was found

                    ' Disposed on every pass and set to Nothing so the Finally block does not
                    ' dispose it a second time.
                    acT.Dispose()
                    acT = Nothing
                Else
                    ' Cancel, Escape or any other non-OK status ends the loop normally.
                    Exit Do
                End If
            Loop

        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' An exception stops the whole pick loop, not just the current pick; the message
                ' is queued together with the exception details.
                MessageAdd2("Fehler beim Ändern der Sichtbarkeit.", ex, MsgTypes.Error, False, Nothing)
            Else
                MessageAdd2("Error changing visibility of AttributeReference.", ex, MsgTypes.Error, False, Nothing)
            End If
            myOK = False
        Finally
            ' Covers an exception thrown in the middle of a pick, while a transaction is still
            ' open.
            If acT IsNot Nothing Then
                acT.Dispose()
                acT = Nothing
            End If
            If acDocLock IsNot Nothing Then
                acDocLock.Dispose()
                acDocLock = Nothing
            End If
        End Try

        Return myOK
    End Function
#End Region


    ''' <summary>
    ''' Returns True only if it wrote the attribute. If the tag does not match, or the attribute
    ''' already has the requested state, it returns False so the caller does not commit. Example:
    ''' AttTag "pos*" and tag "Pos_Nr" compare as "POS_NR" Like "POS*", which is True.
    ''' </summary>
    Private Function chgVisibility(ByRef AttRef As AttributeReference, NewVisibility As Boolean) As Boolean
        Dim myChangeProceeded As Boolean = False
        Dim myChangeAtt As Boolean = False
        If pAttTag.Contains("*") OrElse pAttTag.Contains("?") Then
            myChangeAtt = (AttRef.Tag.ToUpper Like pAttTag.ToUpper)
        Else
            myChangeAtt = (AttRef.Tag.ToUpper = pAttTag.ToUpper)
        End If

        If myChangeAtt = True Then
            If (AttRef.Invisible = True AndAlso NewVisibility = True) Then
                ' The attribute arrives opened for read; UpgradeOpen switches it to write inside
                ' the caller's open transaction before Invisible is set.
                If AttRef.IsWriteEnabled = False Then AttRef.UpgradeOpen()
                AttRef.Invisible = False
                myChangeProceeded = True
            ElseIf (AttRef.Invisible = False AndAlso NewVisibility = False) Then
                If AttRef.IsWriteEnabled = False Then AttRef.UpgradeOpen()
                AttRef.Invisible = True
                myChangeProceeded = True
            End If
        End If

        Return myChangeProceeded
    End Function

#Region "Properties"
    ''' <summary>
    ''' DefaultValue "*" matches the initial field value, so the property grid treats "*" as
    ''' unchanged.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
     System.ComponentModel.DefaultValue("*"),
     System.ComponentModel.DisplayName("Blockname-Filter"),
     System.ComponentModel.Description("Name(s) of Blockreferences this function should work with (wildchar allowed). If any BlockReference is selected which does not match to that Filter no Attribute-Visibility will be changed."),
     System.ComponentModel.Category("Function-Details")>
    Public Property BlkNameFilter() As String
        Get
            Return pBlkNameFilter
        End Get
        Set(ByVal value As String)
            ' Stored without any check; the value is split and matched only when executeFunction
            ' handles a pick.
            pBlkNameFilter = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True),
     System.ComponentModel.DefaultValue("*"),
     System.ComponentModel.DisplayName("Attributename"),
     System.ComponentModel.Description("Name of the Attribute to change the visibility (wildchar allowed)."),
     System.ComponentModel.Category("Function-Details")>
    Public Property AttTag() As String
        Get
            Return pAttTag
        End Get
        Set(ByVal value As String)
            ' Compared as one pattern against each tag, so separating several names with ';'
            ' matches only a tag that contains the literal ';'.
            pAttTag = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True),
     System.ComponentModel.DisplayName("Attribute-Visibility"),
     System.ComponentModel.Description("New visibility state of the Attribute."),
     System.ComponentModel.Category("Function-Details")>
    Public Property AttNewVisibility() As Boolean
        Get
            Return pAttNewAttVisibleState
        End Get
        Set(ByVal value As Boolean)
            ' Read for each pick, so a change applies to the next run of executeFunction.
            pAttNewAttVisibleState = value
        End Set
    End Property
#End Region 'properties

End Class

Imports CBox_BASE
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.CBoxToolsCAD

''' <summary>
''' Swaps the positions of two attributes, named by tag, on block references picked one at a
''' time. Attribute values are not changed.
''' </summary>
<Serializable>
Public Class AcScriptObjects_CADBLOCKATT_ExchangeAttributeReference
    Inherits CBoxBase

    ''' <summary>
    ''' Both tags start empty, and executeFunction refuses to run until both are set.
    ''' </summary>
    Private pBlkNameFilter As String = "*"
    Private pAttTag1 As String = ""
    Private pAttTag2 As String = ""
    '' Default / Preset
    Private pUserDef_FunctionTreeIconImageSmall As System.Drawing.Image = Nothing
    ''' <summary>
    ''' Both icon fields start as Nothing and are filled by the constructor; the overriding
    ''' properties below read and write these fields rather than the base class.
    ''' </summary>
    Private pUserDef_FunctionTreeIconImageLarge As System.Drawing.Image = Nothing

    ''' <summary>
    ''' The tree icons come from the resources. If loading fails, the icon stays Nothing and no
    ''' error is raised.
    ''' </summary>
    Public Sub New()
        ' Field initializers run before the constructor body, so both fields are still Nothing
        ' here and the resource images are loaded every time an instance is constructed.
        If pUserDef_FunctionTreeIconImageSmall Is Nothing Then
            Try
                pUserDef_FunctionTreeIconImageSmall = My.Resources.BlockAttMoveValue_16x16
            Catch ex As Exception
            End Try
        End If
        If pUserDef_FunctionTreeIconImageLarge Is Nothing Then
            Try
                pUserDef_FunctionTreeIconImageLarge = My.Resources.BlockAttMoveValue_32x32
            Catch ex As Exception
            End Try
        End If
    End Sub

#Region "Properties"

#Region "Globals"
    ''' <summary>
    ''' The image is excluded from XML serialization. The setter also passes it to the base
    ''' class so that both copies stay the same.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
    System.Xml.Serialization.XmlIgnore,
    System.ComponentModel.DisplayName(vbTab & vbTab & "Function Tree-IconImage small"),
    System.ComponentModel.Description("Icon for function/node in tree"),
    System.ComponentModel.Category("Global"),
    System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageSmall As System.Drawing.Image
        Get
            ' Returns this class's own field, so an image stored only in the base class would not
            ' show up through this getter.
            Return pUserDef_FunctionTreeIconImageSmall
        End Get
        Set(value As System.Drawing.Image)
            Dim myImgOld As System.Drawing.Image = pUserDef_FunctionTreeIconImageSmall
            ' The local field is updated before the base property is set, so the getter already
            ' returns the new image while the base setter runs.
            pUserDef_FunctionTreeIconImageSmall = value
            MyBase.UserDef_FunctionTreeIconImageSmall = value
        End Set
    End Property

    ''' <summary>
    ''' Same arrangement as the small icon: not written to XML, shown in the property grid with an
    ''' image editor, and the setter copies the value into the base class as well.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
    System.Xml.Serialization.XmlIgnore,
    System.ComponentModel.DisplayName(vbTab & vbTab & "Function Tree-IconImage large"),
    System.ComponentModel.Description("Icon for function/node in tree (preview in popup)"),
    System.ComponentModel.Category("Global"),
    System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageLarge As System.Drawing.Image
        Get
            Return pUserDef_FunctionTreeIconImageLarge
        End Get
        Set(value As System.Drawing.Image)
            Dim myImgOld As System.Drawing.Image = pUserDef_FunctionTreeIconImageLarge
            pUserDef_FunctionTreeIconImageLarge = value
            ' Keeps the base class's copy of the large icon equal to this field, as the small
            ' icon's setter does.
            MyBase.UserDef_FunctionTreeIconImageLarge = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' DefaultValue("*") equals the field initializer, so the property grid treats "*" as the
    ''' unmodified value. executeFunction compares this filter with the VB Like operator, so *, ?, #
    ''' and [...] patterns act as wildcards.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
     System.ComponentModel.DefaultValue("*"),
     System.ComponentModel.DisplayName("BlockNameFilter"),
     System.ComponentModel.Description("Name(s) of Blockreferences this function should work with (wildchar allowed). If any BlockReference is selected which does not match to that Filter no Attribute-Visibility will be changed."),
     System.ComponentModel.Category("Function-Details")>
    Public Property BlkNameFilter() As String
        Get
            ' Because the setter turns null or empty into "*", the getter never returns an empty
            ' string; a value made only of spaces is still stored and is rejected later by
            ' executeFunction.
            Return pBlkNameFilter
        End Get
        Set(ByVal value As String)
            ' Null or empty is stored as "*", so the filter then accepts every block name.
            If String.IsNullOrEmpty(value) Then
                pBlkNameFilter = "*"
            Else
                pBlkNameFilter = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The tag is stored exactly as typed. executeFunction trims it only to test for emptiness and
    ''' passes the stored, untrimmed value to the attribute lookup.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
     System.ComponentModel.DefaultValue(""),
     System.ComponentModel.DisplayName("AttributeName 1"),
     System.ComponentModel.Description("Name of the attribute 1 / Name des Attributs 1."),
     System.ComponentModel.Category("Function-Details")>
    Public Property AttTag1() As String
        Get
            Return pAttTag1
        End Get
        Set(ByVal value As String)
            pAttTag1 = value
        End Set
    End Property

    ''' <summary>
    ''' Same rules as AttTag1: stored as typed, checked for emptiness after trimming, and looked up
    ''' untrimmed.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
     System.ComponentModel.DefaultValue(""),
     System.ComponentModel.DisplayName("AttributeName 2"),
     System.ComponentModel.Description("Name of the attribute 2 / Name des Attributs 2."),
     System.ComponentModel.Category("Function-Details")>
    Public Property AttTag2() As String
        Get
            Return pAttTag2
        End Get
        Set(ByVal value As String)
            pAttTag2 = value
        End Set
    End Property

#End Region 'properties


#Region "overwritten properties and functions"
    ''' <summary>
    ''' Every text property in this class chooses its language the same way. LanguageCodeShort is
    ''' upper-cased and tested for a "DE" prefix, so "de" becomes "DE" and selects German, while
    ''' every other code falls back to English.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute Positionen tauschen (manuell)"
            Else
                Return "Attributes positions exchange (manual)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The localized group name comes first, followed by a line break and then the
                ' function's own text.
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Attributspositionen tauschen (manuell) (2 Attributspositionen tauschen)."
            Else
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Attributes positions exchange (manual) (exchange 2 attributes positions)."
            End If
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is looked up by the integer form of the current language code instead
            ' of the "DE" prefix test that the other texts use.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCKATT(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property


    ''' <summary>
    ''' Returns True unconditionally; no setting or document state can disable this function.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Returns the same strings as AcScriptItemName for each language.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute Positionen tauschen (manuell)"
            Else
                Return "Attributes positions exchange (manual)"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds two paragraphs: a vbNewLine on its own and then a vbNewLine before the second
    ''' sentence, which leaves a blank line between them.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim myDescriptionsLong As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            myDescriptionsLong = "Diese Funktion tauscht für gewählte Blockdefinition(en) die Attributspoitionen 2er Attribute."
            myDescriptionsLong &= vbNewLine
            myDescriptionsLong &= vbNewLine & "Die Attributwerte werden nicht angetastet, nur die Positionen werden getauscht."
        Else
            myDescriptionsLong = "This function exchange for block-insertions 2 attributes by position."
            myDescriptionsLong &= vbNewLine
            myDescriptionsLong &= vbNewLine & "The attribute values are not touched, just the positions are exchanged."
        End If
        Return myDescriptionsLong
    End Function

    ''' <summary>
    ''' The Try body only sets myOK to True, so this method returns True.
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
    ''' Checks the settings, then locks the document and lets the user pick block references one
    ''' after another until Enter or Esc. Each pick gets its own transaction, so the swap for one
    ''' pick is committed or discarded independently of the others. Returns False if a check fails
    ''' or an exception is thrown, otherwise True.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        ' myOK acts as a gate: each check runs only while it is still True, so only the first
        ' failing setting is reported and the pick loop is skipped.
        Dim myOK As Boolean = True


        ' checks
        If myOK = True AndAlso String.IsNullOrEmpty(pBlkNameFilter.Trim) = True Then
            ' Example: a filter of "   " passes the setter unchanged, becomes "" after Trim, and
            ' cancels the function here.
            myOK = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                AcSendMessage(vbNewLine & "'BlockNameFilter' nicht definiert, Funktion abgebrochen.", True, False, True)
            Else
                AcSendMessage(vbNewLine & "'BlockNameFilter' not defined, function cancelled.", True, False, True)
            End If
        End If

        ' A tag made only of blanks counts as missing, just like an empty one.
        If myOK = True AndAlso String.IsNullOrEmpty(pAttTag1.Trim) = True Then
            myOK = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                AcSendMessage(vbNewLine & "'Attributename 1' nicht angegeben, Funktion abgebrochen.", True, False, True)
            Else
                AcSendMessage(vbNewLine & "'Attributename 1' not defined, function cancelled.", True, False, True)
            End If
        End If

        If myOK = True AndAlso String.IsNullOrEmpty(pAttTag2.Trim) = True Then
            myOK = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                AcSendMessage(vbNewLine & "'Attributename 2' nicht angegeben, Funktion abgebrochen.", True, False, True)
            Else
                AcSendMessage(vbNewLine & "'Attributename 2' not defined, function cancelled.", True, False, True)
            End If
        End If


        ' change
        If myOK = True Then
            ' These are declared outside the Try so that Finally can release whichever ones were
            ' created before an exception.
            Dim AcEditor As Editor = Nothing
            Dim acDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim acT As Transaction = Nothing

            Try
                AcEditor = AcadDoc.Editor
                ' Writing to the database outside a normal command context needs this lock. It is
                ' held for the whole pick loop and released in Finally after the transaction.
                acDocLock = AcadDoc.LockDocument()

                ' promptresults, define msg
                Dim myPromptEntOpts As PromptEntityOptions = Nothing
                ' The prompt and reject texts follow the same "DE" language test as the item
                ' names.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    myPromptEntOpts = New PromptEntityOptions("Blockeinfügung wählen: ")
                    myPromptEntOpts.SetRejectMessage("Nur Blöcke zulässig." & vbNewLine)
                Else
                    myPromptEntOpts = New PromptEntityOptions("Select block-insertion: ")
                    myPromptEntOpts.SetRejectMessage("Only block-insertions allowed." & vbNewLine)
                End If
                ' SetRejectMessage has to be called before AddAllowedClass. The True argument
                ' accepts BlockReference itself only, not classes derived from it.
                myPromptEntOpts.AddAllowedClass(GetType(BlockReference), True)
                ' Picks on locked layers are refused by the prompt, because moving attributes
                ' would write to entities on such layers.
                myPromptEntOpts.AllowObjectOnLockedLayer = False
                ' AllowNone lets an empty Enter end the loop instead of prompting again.
                myPromptEntOpts.AllowNone = True

                ' do until cancel
                Dim myDoItAgain As Boolean = True
                ' The loop ends only when a pick returns no valid id, or earlier when an exception
                ' passes control to Catch.
                Do While myDoItAgain = True

                    ' GetEntity blocks until the user picks an allowed object, presses Enter or
                    ' presses Esc; rejected object types are refused by the prompt itself and do
                    ' not return here.
                    Dim myPromptRes As PromptEntityResult = AcEditor.GetEntity(myPromptEntOpts)

                    ' The status is not checked. Esc or Enter returns a null id, which fails
                    ' IsValid and ends the loop.
                    If Not myPromptRes Is Nothing AndAlso myPromptRes.ObjectId.IsValid = True Then
                        ' get object (blkref)
                        acT = AcadDoc.Database.TransactionManager.StartTransaction()

                        ' The reference is opened ForRead; TryCast yields Nothing rather than
                        ' throwing if the object is not a BlockReference, and that case just skips
                        ' to disposing the transaction.
                        Dim myBlkRef As BlockReference = TryCast(acT.GetObject(myPromptRes.ObjectId, OpenMode.ForRead), BlockReference)

                        If Not myBlkRef Is Nothing Then

                            ' The name is resolved inside the same transaction as the pick, so it
                            ' is read from the same database state as the attributes.
                            Dim myBlockName As String = TORTERIOAcTools.getBlockName(acT, myBlkRef, True)

                            ' Like is always used here, so a filter without wildcards must
                            ' match the whole name. Both sides are upper-cased, so "tb*"
                            ' matches "TB_A4".
                            If myBlockName.ToUpper Like Me.BlkNameFilter.ToUpper Then
                                ' Both attributes are fetched from this reference's own attribute
                                ' collection in read mode; a Nothing result is treated below as a
                                ' missing tag.
                                Dim myAttRef1 As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(acT, myBlkRef.AttributeCollection, AttTag1, OpenMode.ForRead)
                                Dim myAttRef2 As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(acT, myBlkRef.AttributeCollection, AttTag2, OpenMode.ForRead)


                                ' The swap runs only if both tags were found; if even one is
                                ' missing, neither attribute moves.
                                If (Not myAttRef1 Is Nothing AndAlso Not myAttRef2 Is Nothing) Then
                                    ' Both positions are read before either one is written.
                                    ' Otherwise the second attribute would receive its own,
                                    ' already moved position. Example: if A is at (0,0) and B
                                    ' is at (10,5), A moves to (10,5) and B moves to (0,0).
                                    Dim myAttRef1_Pos As Autodesk.AutoCAD.Geometry.Point3d = TORTERIOAcTools.getTextPositionPoint(myAttRef1)
                                    ' Both positions are value copies of Point3d, so later writes
                                    ' to the attributes cannot change these two locals.
                                    Dim myAttRef2_Pos As Autodesk.AutoCAD.Geometry.Point3d = TORTERIOAcTools.getTextPositionPoint(myAttRef2)
                                    ' set new
                                    If myAttRef1.IsWriteEnabled = False Then myAttRef1.UpgradeOpen()
                                    ' UpgradeOpen is needed because the attribute was opened
                                    ' ForRead; writing to an object opened for read would throw.
                                    TORTERIOAcTools.setPositionPoint(myAttRef1, myAttRef2_Pos)
                                    If myAttRef2.IsWriteEnabled = False Then myAttRef2.UpgradeOpen()
                                    ' The commit covers this pick only; the next pick starts a new
                                    ' transaction.
                                    TORTERIOAcTools.setPositionPoint(myAttRef2, myAttRef1_Pos)
                                    ' commit
                                    acT.Commit()
                                Else

                                    ' Only the first missing tag is reported. Nothing was
                                    ' written, and the transaction is aborted at Dispose
                                    ' below.
                                    If myAttRef1 Is Nothing Then
                                        ' The message shows the tag as stored, without trimming,
                                        ' which helps spot stray spaces.
                                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                            AcSendMessage("Attname 1 nicht enthalten ('" & Me.pAttTag1 & ").", True, False, True)
                                        Else
                                            AcSendMessage("Attname 1 does not exist ('" & Me.pAttTag1 & ").", True, False, True)
                                        End If
                                    ElseIf myAttRef2 Is Nothing Then
                                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                            AcSendMessage("Attname 2 nicht enthalten ('" & Me.pAttTag2 & ").", True, False, True)
                                        Else
                                            AcSendMessage("Attname 2 does not exist ('" & Me.pAttTag2 & ").", True, False, True)
                                        End If
                                    End If
                                End If
                            Else
                                ' does not match 
                                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    ' A filter mismatch only prints a message; the loop keeps
                                    ' running, so the user can pick another block.
                                    AcSendMessage("Blockname entspricht nicht dem Filter." & vbNewLine, True, False, True)
                                Else
                                    AcSendMessage("Blockname does not match to filter." & vbNewLine, True, False, True)
                                End If
                            End If
                        End If 'If Not myBlkRef Is Nothing Then

                        ' Disposing without a commit aborts the transaction, so a rejected or
                        ' incomplete pick leaves the drawing unchanged.
                        acT.Dispose()
                        ' Clearing the variable keeps Finally from disposing this transaction a
                        ' second time and marks that no pick is in progress.
                        acT = Nothing
                    Else
                        ' no more selection, done
                        myDoItAgain = False
                    End If
                Loop
                ' This is reached only when the loop ends through an empty pick or a cancelled
                ' pick.
                myOK = True

            Catch ex As Exception
                ' An exception ends the loop. The current pick's open transaction is aborted
                ' in Finally, while swaps committed for earlier picks remain.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    ' The error is recorded together with the exception through MessageAdd2
                    ' instead of the command-line AcSendMessage used for user mistakes.
                    MessageAdd2("Fehler bei tauschen von Attributspositionen.", ex, MsgTypes.Error, False, Nothing)
                Else
                    MessageAdd2("Error exchanging attribute positions.", ex, MsgTypes.Error, False, Nothing)
                End If
                ' An exception makes the whole call report failure, even if swaps on earlier picks
                ' were already committed.
                myOK = False
            Finally
                ' acT is non-Nothing here only when an exception interrupted a pick, because a
                ' normal pass disposes it and clears it inside the loop.
                If acT IsNot Nothing Then
                    acT.Dispose()
                    acT = Nothing
                End If
                ' The lock is released last, after any open transaction has been disposed.
                If acDocLock IsNot Nothing Then
                    acDocLock.Dispose()
                    acDocLock = Nothing
                End If
            End Try
        End If

        ' False means a setting check failed or an exception occurred; picks that ended because of
        ' a filter mismatch or a missing tag still return True.
        Return myOK
    End Function

#End Region


End Class

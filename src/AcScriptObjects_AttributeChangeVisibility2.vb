' Sets or clears the Invisible flag of attribute references in every block that the block-name
' filter selects, without asking the user to pick objects. executeFunction rejects empty filters,
' locks the document and opens one transaction. It then gets block ids from
' getSelectionSet_ByDynamicBlockNames using BlkNameFilter. For each attribute it calls
' chgVisibility, which checks the tag against AttTag and writes only when the flag really changes.
' The number of changed attributes decides whether the transaction is committed and is reported on
' the command line.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput

Imports Autodesk.AutoCAD.DatabaseServices

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging


Imports System.IO
Imports System.Drawing
Imports System.ComponentModel
Imports System.ComponentModel.Design

<Serializable()> Public Class AcScriptObjects_AttributeChangeVisibility2
    Inherits CBoxBase

#Region "User Properties"

    ''' <summary>
    ''' The '*' defaults let a new instance run against every block and every tag. The visibility
    ''' default True means make visible.
    ''' </summary>
    Private pBlkNameFilter As String = "*"
    Private pAttTag As String = "*"
    Private pAttNewAttVisibleState As Boolean = True

    ''' <summary>
    ''' Blocknames to check.
    ''' </summary>
    ''' <value>The blockname filter.</value>
    <Browsable(True), DefaultValue("*")>
    <Category("Function-Details"), DisplayName("Blockname-Filter"),
    Description("Name(s) of Blockreferences this function should work with (wildchar allowed). If any BlockReference is selected which does not match to that Filter no Attribute-Visibility will be changed.")>
    Public Property BlkNameFilter As String
        Get
            Return pBlkNameFilter
        End Get
        Set(ByVal value As String)
            ' Passed unchanged to the selection helper, which applies it; this class does no
            ' block-name matching of its own.
            pBlkNameFilter = value
        End Set
    End Property

    ''' <summary>
    ''' Attributename to change.
    ''' </summary>
    ''' <value>The attribute name filter.</value>
    <Browsable(True), DefaultValue("*")>
    <Category("Function-Details"), DisplayName("Attributename"),
    Description("Name of the Attribute to change the visibility (wildchar allowed).")>
    Public Property AttTag As String
        Get
            Return pAttTag
        End Get
        Set(ByVal value As String)
            ' chgVisibility uses this string whole as one pattern, without splitting it at ';'.
            pAttTag = value
        End Set
    End Property

    ''' <summary>
    ''' Attributevisibiliy of a specific Attributename.
    ''' </summary>
    ''' <value>The new visibility state.</value>
    <Browsable(True)>
    <Category("Function-Details"), DisplayName("Attribute-Visibility"),
    Description("New visibility state of the Attribute.")>
    Public Property AttNewVisibility As Boolean
        Get
            Return pAttNewAttVisibleState
        End Get
        Set(ByVal value As Boolean)
            ' True means visible, which chgVisibility maps to Invisible = False.
            pAttNewAttVisibleState = value
        End Set
    End Property

#End Region 'Properties


#Region "Constructors"

    '---------------------------------------------------------------------------------
    ' TYPE:     Constructor
    ' NAME:     New
    ' PURPOSE:  Constructors for current class.
    '           used to create a new instance
    '---------------------------------------------------------------------------------
    Public Sub New()

        MyBase.New()

    End Sub
#End Region 'Constructors

    Public Overrides ReadOnly Property AcScriptItemName As String
        <System.Diagnostics.DebuggerStepThrough()> Get
            ' A short language code starting with DE, in any case, gets German text; every other
            ' code gets English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute Sichtbarkeit steuern (automatisch alle lt. Filter)"
            Else
                Return "Change visibility of attribute (automatically all matching filter)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        <System.Diagnostics.DebuggerStepThrough()> Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf &
                "Sichtbarkeit eines Attribut steuern (sichtbar oder unsichtbar schalten, automatisch für alle Objekte lt. Filter)"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf &
                "Change visibility of attribute manually (switch to visible or invisible, automatically for all blocks matching with filter)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        <System.Diagnostics.DebuggerStepThrough()> Get
            ' The group name comes from the shared constants table, indexed by the numeric
            ' language code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCKATT(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        <System.Diagnostics.DebuggerStepThrough()> Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute Sichtbarkeit steuern (automatisch alle lt. Filter)"
            Else
                Return "Change visibility of attribute (automatically all matching filter)"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strReturn As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            strReturn = "Diese Funktion stellt die Sichtbarkeit eines Attributs auf JA oder NEIN."
            strReturn &= vbCrLf & "Die Objektauswahl findet hier AUTOMATISCH statt, alle Blöcke entsprechend Filter"
            strReturn &= vbCrLf & ""
            strReturn &= vbCrLf & "Diese Filter können einfache Namen sein, bei Mehrfachangaben sollten diese durch ';' getrennt sein (bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden."
            strReturn &= vbCrLf & "Wird das Attribut lt. Namensangabe darin gefunden, wird die Sichtbarkeit entsprechend geschaltet."
        Else
            strReturn = "This function sets the visibility of an attribute to YES or NO."
            strReturn &= vbCrLf & "The object selection is done automatically, for all blocks matching the filter settings."
            strReturn &= vbCrLf & ""
            strReturn &= vbCrLf & "This filter can have single names as well as multiple names separated by ';' and can also contain wild-char ';' and '?'."
            strReturn &= vbCrLf & "If an attribut with the defined name exist the visibility of that attribute will be set."
        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' The Try body only sets the result, so this always returns True and ignores Path.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim bReturn As Boolean = False

        Try

            bReturn = True
        Catch ex As Exception
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns False when a filter is missing or an exception occurs. Finding nothing to change
    ''' still returns True and reports a count of 0.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim bOK As Boolean = True

        ' Only Nothing or an empty string is rejected here; a value of spaces passes this check.
        If bOK AndAlso String.IsNullOrEmpty(pBlkNameFilter) Then
            bOK = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Kein (gültiger) Blocknamenfilter definiert", Nothing, MsgTypes.Undefined, False, Nothing)
            Else
                MessageAdd2("No (valid) blockname-filter defined", Nothing, MsgTypes.Undefined, False, Nothing)
            End If
        End If

        If bOK AndAlso String.IsNullOrEmpty(pAttTag) Then
            bOK = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Kein (gültiger) Attributnamenfilter definiert", Nothing, MsgTypes.Undefined, False, Nothing)
            Else
                MessageAdd2("No (valid) attributename-filter defined", Nothing, MsgTypes.Undefined, False, Nothing)
            End If
        End If

        ' Counts attributes whose flag was actually changed, not attributes whose tag matched.
        Dim lAttCount As Integer = 0

        If bOK Then
            Dim myEd As Editor = Nothing
            Dim myDocLock As DocumentLock = Nothing
            Dim myTrans As Transaction = Nothing
            Try
                myEd = AcadDoc.Editor
                ' The lock is taken before the transaction; Finally releases them in reverse
                ' order.
                myDocLock = AcadDoc.LockDocument
                myTrans = AcadDoc.Database.TransactionManager.StartTransaction

                ' Block-name filtering happens inside this helper with pBlkNameFilter. The same
                ' transaction is passed so that the returned ids can be opened through it below.
                Dim AcSSet As ObjectIdCollection = getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, myTrans, pBlkNameFilter, "*", False, False, "")
                If (Not AcSSet Is Nothing) Then
                    If AcSSet.Count > 0 Then
                        For Each ent In AcSSet
                            Dim oID As ObjectId = CType(ent, ObjectId)
                            ' TryCast turns ids that are not block references into Nothing, so
                            ' they are skipped instead of raising an error.
                            Dim MyBlRef = TryCast(myTrans.GetObject(oID, OpenMode.ForRead), BlockReference)
                            If (Not MyBlRef Is Nothing) Then
                                If (Not MyBlRef.AttributeCollection Is Nothing) Then
                                    If MyBlRef.AttributeCollection.Count > 0 Then
                                        For Each AttID As ObjectId In MyBlRef.AttributeCollection
                                            ' Attributes are opened ForRead; chgVisibility
                                            ' upgrades only the ones it changes.
                                            Dim oAttRef = TryCast(myTrans.GetObject(AttID, OpenMode.ForRead), AttributeReference)
                                            If (Not oAttRef Is Nothing) Then
                                                If chgVisibility(oAttRef, pAttNewAttVisibleState) Then
                                                    lAttCount += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

                ' Commits only when something changed. Otherwise the transaction is disposed
                ' uncommitted in Finally, with nothing to lose.
                If lAttCount > 0 Then myTrans.Commit()

                ' The count is reported even when it is 0.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    AcSendMessage("Attribute bearbeitet: " & lAttCount.ToString, True, False, True)
                Else
                    AcSendMessage("Attributs modified: " & lAttCount.ToString, True, False, True)
                End If

            Catch ex As Exception
                ' The transaction is then disposed without commit, so every change made in this
                ' run is rolled back, including ones already counted.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler beim Ändern der Sichtbarkeit.", ex, MsgTypes.Undefined, False, Nothing)
                Else
                    MessageAdd2("Error changing visibility of AttributeReference.", ex, MsgTypes.Undefined, False, Nothing)
                End If
                bOK = False
            Finally
                ' The transaction must end before the document lock is released.
                If (Not myTrans Is Nothing) Then
                    myTrans.Dispose()
                    myTrans = Nothing
                End If
                If (Not myDocLock Is Nothing) Then
                    myDocLock.Dispose()
                    myDocLock = Nothing
                End If
            End Try
        End If

        Return bOK
    End Function

    ''' <summary>
    ''' Changes the visibility of the AttributeReference if its tag matches the filter.
    ''' </summary>
    ''' <param name="AttRef">The AttributeReference to change.</param>
    ''' <param name="NewVisibility">The new visibility state.</param>
    ''' <returns>Returns TRUE if Att was changed else FALSE (error, filter...).</returns>
    Private Function chgVisibility(ByRef AttRef As AttributeReference, NewVisibility As Boolean) As Boolean
        ' Tag and filter are both upper-cased, so matching ignores case. If AttTag contains '*' or
        ' '?', the Like operator is used; otherwise the tags must be equal. Example: AttTag 'pos*'
        ' matches tag POS_NR, and AttTag 'pos' matches only POS.
        Dim bRet As Boolean = False
        Dim bFilterComplied As Boolean = False
        If pAttTag.Contains("*") OrElse pAttTag.Contains("?") Then
            bFilterComplied = (AttRef.Tag.ToUpper Like pAttTag.ToUpper)
        Else
            bFilterComplied = (AttRef.Tag.ToUpper = pAttTag.ToUpper)
        End If
        ' Writes only when the current flag differs. An invisible attribute with NewVisibility
        ' True becomes visible and returns True. An already visible one with NewVisibility True is
        ' left alone and returns False, so it is not counted.
        If bFilterComplied Then
            If (AttRef.Invisible AndAlso NewVisibility) Then
                ' UpgradeOpen is required because executeFunction opened the attribute ForRead.
                ' Only attributes that actually change are opened for write.
                If Not AttRef.IsWriteEnabled Then AttRef.UpgradeOpen()
                AttRef.Invisible = False
                bRet = True
            ElseIf (Not AttRef.Invisible AndAlso Not NewVisibility) Then
                If Not AttRef.IsWriteEnabled Then AttRef.UpgradeOpen()
                AttRef.Invisible = True
                bRet = True
            End If
        End If
        Return bRet
    End Function

End Class

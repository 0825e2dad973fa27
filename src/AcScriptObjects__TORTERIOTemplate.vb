' For every insertion of blocks matching a name filter, finds the largest-area polyline on the
' configured layers inside the block definition. It writes that area, formatted with two decimals,
' into a named attribute of the insertion. executeFunction runs only when IsActivated confirms
' activation for the executing assembly; otherwise it posts a not-activated message. The work
' happens in the active document under one transaction and a document lock, so all attribute
' writes commit together or are dropped on error. Three property-grid properties supply the
' filter, the layer list and the attribute name, with defaults preset in the fields.
Imports Autodesk.AutoCAD.DatabaseServices

Imports System.Runtime.InteropServices

Imports CBox_BASE

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools_Ext

<Serializable()> Public Class AcScriptObjects__TORTERIOTemplate
    Inherits CBoxBase


#Region "function-specific variables"
    ''' <summary>
    ''' Default filter; the '*' is a wildcard passed on to the selection helper.
    ''' </summary>
    Private pBlkNameFilter As String = "IA_MO_*" ' define the name of the block to change
    ''' <summary>
    ''' Treated as a comma-separated layer list and matched case-insensitively in executeFunction.
    ''' </summary>
    Private pAreaLayer As String = "B_HB_IA_MOEB"   'layer of the polyline with the surface
    ''' <summary>
    ''' Name of the attribute on each insertion that receives the formatted area.
    ''' </summary>
    Private pAttname As String = "FLAECHE"   'attributename to set the result to
#End Region

#Region "custom function properties"
    Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Blockfläche berechnen"
            Else
                Return "Blockarea"
            End If
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Berechnet die Fläche einer Polylinie in einem Block und schreibt diese in ein Attribut"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Calculates the Area of a polyline inside a block and sets an attribute"
            End If
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCK(CBoxBase.LanguageCodeAsInt)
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
                Return "Blockfläche berechnen"
            Else
                Return "Blockarea"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the same group-prefixed text as AcScriptItemDescription; mText is not used.
    ''' </summary>
    Overrides Function AcScriptItemDescriptionsLong() As String
        Dim mText As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Berechnet die Fläche einer Polylinie in einem Block und schreibt diese in ein Attribut"
        Else
            Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Calculates the Area of a polyline inside a block and sets an attribute"
        End If
    End Function

    Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            ' "*" for all companies or comma separated names
            Return "*"
        End Get
    End Property

    Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2019-10-21"
        End Get
    End Property

    Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2019-10-21"
        End Get
    End Property

    ''' <summary>
    ''' Auto-implemented read-only override; the value appears in the not-activated message.
    ''' </summary>
    Overrides ReadOnly Property TORTERIORegAppName() As String = "CBox_Advanced"

    Overrides ReadOnly Property TORTERIORegAppID() As String = "5930"

    ''' <summary>
    ''' Returns True: the Try holds only an assignment.
    ''' </summary>
    Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim mReturnBoolean As Boolean = False
        Try
            mReturnBoolean = True

        Catch ex As Exception
        End Try
        Return mReturnBoolean
    End Function

    ''' <summary>
    ''' Returns True unless the module is not activated or an exception occurs.
    ''' </summary>
    Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim mRetBoolean As Boolean = True


        'first, check your dll is activated:
        If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then

            Dim mTrans As Transaction = Nothing
            Dim mDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing

            Try
                'Get the current document and database, and start a transaction
                AcadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                mTrans = AcadDoc.Database.TransactionManager.StartTransaction()
                mDocLock = AcadDoc.LockDocument

                'Startup actions -- BE AWARE OF CURRENTLY OPEN TRANSACTIONS WHEN USING MODELESS FORMS IN AUTOCAD!!!!!
                Dim mblkself_Objectids As ObjectIdCollection
                Dim mblkself_DBObjColl As DBObjectCollection
                mblkself_Objectids = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, mTrans, pBlkNameFilter, "*", True, False, "")
                ' Converts the IDs into objects opened ForWrite within the same transaction.
                mblkself_DBObjColl = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.DBObjectIDCollection_to_DBObjectCollection(mblkself_Objectids, mTrans, OpenMode.ForWrite)
                Dim mDefBlockTableRecord As BlockTableRecord

                If Not mblkself_DBObjColl Is Nothing Then
                    ' The loop variable is typed BlockReference. A selected object of another type
                    ' raises an exception, which lands in the Catch, so nothing from that run is
                    ' committed.
                    For Each mBlkRef As BlockReference In mblkself_DBObjColl
                        ' The definition is looked up again for each insertion, even when several
                        ' insertions share one definition.
                        mDefBlockTableRecord = getBlockDef(mTrans, mBlkRef, OpenMode.ForWrite, True)

                        ' -1 is the "none found" sentinel; any polyline area, even 0, is larger,
                        ' so the first match always replaces it.
                        Dim mAreaSelf As Double = -1
                        ' Areas come from the definition's geometry, so all insertions of one
                        ' definition get the same value regardless of their insertion scale.
                        For Each mObjID As ObjectId In mDefBlockTableRecord
                            Dim mDBO As Entity = mTrans.GetObject(mObjID, OpenMode.ForRead)
                            ' Both the layer list and the entity layer are wrapped in commas and
                            ' uppercased. With "A,B_HB" as the list, an entity on "b_hb" matches
                            ' because ",B_HB," occurs in ",A,B_HB,". An entity on "B" does not
                            ' match, because ",B," is not found.
                            If String.Concat(",", pAreaLayer, ",").ToUpper.Contains(String.Concat(",", mDBO.Layer.ToUpper, ",")) AndAlso TypeOf mDBO Is Polyline Then
                                Dim mPoly As Polyline = mDBO
                                'is polyline
                                If mPoly.Area > mAreaSelf Then
                                    mAreaSelf = mPoly.Area
                                End If
                            End If
                        Next
                        'if found, then set the value
                        If mAreaSelf > -1 Then
                            'Set attribute
                            Dim mAttVal As String = mAreaSelf.ToString("#.00")
                            ' "#.00" keeps two decimals and drops a leading zero, so 40 becomes
                            ' "40.00" and 0.5 becomes ".50".
                            BlockRefSetAttValue(mTrans, mBlkRef.AttributeCollection, pAttname, mAttVal, False, False)
                        End If
                    Next
                End If
                ' On success the transaction and lock are disposed here and set to Nothing. This
                ' section runs only when no exception occurred, so the Catch cleanup never sees
                ' them.
                mTrans.Commit()
                mTrans.Dispose()
                mTrans = Nothing
                mDocLock.Dispose()
                mDocLock = Nothing

            Catch ex As Exception
                ' Disposing a transaction that was never committed discards every attribute value
                ' written in this run.
                If Not mTrans Is Nothing Then
                    mTrans.Dispose()
                End If
                If Not mDocLock Is Nothing Then
                    mDocLock.Dispose()
                End If

                ' The error box is in German whatever the language setting, and shows the full
                ' exception text.
                MsgBox("Es ist ein Fehler aufgetreten." & vbCrLf & ex.ToString)
                mRetBoolean = False
            End Try

        Else 'dll is not activated

            ' The message names the registration app and the executing assembly, so the user can
            ' tell which module needs activating.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName().Name & ").")
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName().Name & ").")
            End If
            mRetBoolean = False
        End If

        Return mRetBoolean
    End Function

#End Region


#Region "function-specific properties"

    ''' <summary>
    ''' The Editor attribute attaches a custom UITypeEditor to this entry in the property grid.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Blocknamefilter")> _
    <System.ComponentModel.Description("Name of the block to check" & vbCrLf & "Blocknamenfilter fpr den zu prüfenden Block")> _
    <System.ComponentModel.Category("Function-Details")> _
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_DWG_OPEN), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property BlkNameFilter() As String
        Get
            Return pBlkNameFilter
        End Get
        Set(ByVal value As String)
            pBlkNameFilter = value
        End Set
    End Property

    ''' <summary>
    ''' Uses a text editor in the grid; several layers can be entered separated by commas, as the
    ''' comma matching in executeFunction expects.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Poly-Layer")> _
    <System.ComponentModel.Description("Layer of the polyline to calculate area" & vbCrLf & "Layer auf dem die Polylinie für die Flächenberechnung liegt")> _
    <System.ComponentModel.Category("Function-Details")> _
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property DestBlkLayer() As String
        Get
            Return pAreaLayer
        End Get
        Set(ByVal value As String)
            pAreaLayer = value
        End Set
    End Property


    ''' <summary>
    ''' Plain text entry; the value is passed to BlockRefSetAttValue as the attribute name.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Attribute")> _
    <System.ComponentModel.Description("Attribute for the Areavalue" & vbCrLf & "Attribut für den Flächenwert")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property Attname() As String
        Get
            Return pAttname
        End Get
        Set(ByVal value As String)
            pAttname = value
        End Set
    End Property

#End Region

End Class

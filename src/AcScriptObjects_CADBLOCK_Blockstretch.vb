' Interactively rescales picked block references so that a chosen start point is carried to a
' chosen end point. executeFunction holds one document lock for the whole session and loops. Each
' pass opens a transaction, asks for a block through GetBlock and SelectElement, and asks for
' start and end points. It then derives per-axis scale ratios from the distances between the
' insertion point and those points, and commits. The loop ends on the first pass that gets no
' block reference or no point, and GetClearDouble replaces every unusable ratio.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput

Imports System.Drawing

Imports TORTERIO.CBox_BASE
Imports TORTERIO.CBox_BASE.Stringtools
Imports TORTERIO.CBox_BASE.Constants
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.AcDiesel
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.ExtensionMethods



<Serializable()>
Public Class AcScriptObjects_CADBLOCK_Blockstretch : Inherits CBoxBase

#Region "Define local functionvariables"
    Private pLayer As String = ""
    Private pBlockName As String = ""
    Private pRotation As Double = 0.0
    Private pScale As Double = 1.0
    Private pInsX As Double = 0.0
    Private pInsY As Double = 0.0
    Private pInsZ As Double = 0.0
#End Region

#Region "Define local function constructor"
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Define local function properties"
    ''' <summary>
    ''' item name in AutoCAD-Plugin tree
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Block strecken"
            Else
                Return "Block stretch"
            End If
        End Get
    End Property
    ''' <summary>
    ''' item description, displayed as tooltip in the CBox Toolmanager
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf & "Streckt einen Block"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "stretches a blockreference"
            End If
        End Get
    End Property
    ''' <summary>
    ''' name of the group this item belongs to
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCK(LanguageCodeAsInt)
        End Get
    End Property
    ''' <summary>
    ''' allow execution
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' item name in AutoCAD-Plugin tree
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Block strecken"
            Else
                Return "Block stretch"
            End If
        End Get
    End Property
    ''' <summary>
    ''' detailled description for this item, displayed above the list of functions
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim ret As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Return AcScriptItemGroupName & ": " & vbCrLf & "Streckt einen Block"
        Else
            Return AcScriptItemGroupName & ": " & vbCrLf & "stretches a blockreference"
        End If
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "*"
        End Get
    End Property

    ''' <summary>
    ''' date this function was introduced
    ''' </summary>
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-10-28"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2021-01-26"
        End Get
    End Property



    ''' <summary>
    ''' Initializing this AcScipt-Class
    ''' </summary>
    ''' <param name="Path">string with path to Acad-Runtime</param>
    ''' <returns>boolean with success of initialising Class functions</returns>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim ret As Boolean = False

        Try

            ret = True
        Catch ex As Exception
        End Try

        Return ret
    End Function
#End Region

#Region "Define local function methods"
    ''' <summary>
    ''' main-function as entrypoint for AutoCAD-Plugin
    ''' </summary>
    ''' <param name="AcadDoc">the such named Autodocument</param>
    ''' <returns>boolean with success of main/this function</returns>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        '--- Ergebnisstatus der Funktion.  
        Dim success As Boolean = True
        '-- Set Document- and Databaselock-placeholder
        Dim lockDoc As DocumentLock = Nothing
        Dim trans As Transaction = Nothing
        Dim ret As BlockReference

        ' The lock is taken once before the loop and released only in the Finally. Every pass
        ' therefore runs under the same lock, while each pass gets its own transaction.
        Try
            Dim keepRunning As Boolean = True

            '-- DocumentLock
            lockDoc = AcadDoc.LockDocument()

            ' Each pass ends in one of two ways: commit and continue with a new pick, or dispose
            ' without commit and stop. Cancelling any prompt therefore ends the command and leaves
            ' the current block unchanged.
            While keepRunning
                '-- Start Transaction
                trans = AcadDoc.Database.TransactionManager.StartTransaction()

                '-- Read-/Write-Stuff
                ret = GetBlock(trans, AcadDoc)
                ' A Nothing result covers both a cancelled pick and a picked entity that is not a
                ' block reference.
                If Not ret Is Nothing Then

                    Dim startPoint As Point3d

                    Dim msg As String = ""
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        msg = "Startpunkt: "
                    Else
                        msg = "Startpoint: "
                    End If

                    ' startPoint is handed to getPoint, and only a True result continues to the
                    ' end-point prompt. On False the transaction is dropped and the loop ends.
                    startPoint = New Point3d
                    If getPoint(AcadDoc.Editor, msg, startPoint) Then

                        Dim endPoint As Point3d
                        msg = ""
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            msg = "Endpunkt: "
                        Else
                            msg = "Endpoint: "
                        End If
                        endPoint = New Point3d
                        ' The start point is passed along with the end-point prompt, and a False
                        ' result again ends the loop without changes.
                        If getPoint(AcadDoc.Editor, msg, endPoint, startPoint) Then
                            '-- Translate Poins to BCS
                            Dim bcs As Matrix3d = AcadDoc.Editor.CurrentUserCoordinateSystem
                            Dim brPoint As Point3d = ret.Position
                            ' The insertion point is mapped through the inverse of the current UCS
                            ' matrix before distances are taken. The picked points are used
                            ' exactly as getPoint returns them.
                            Dim realPoint As Point3d = brPoint.TransformBy(bcs.Inverse)
                            Dim startPointInBCS As Point3d = startPoint.TransformBy(bcs)
                            ' Each axis gets a ratio of end distance to start distance, both
                            ' measured from the insertion point. Example: insertion X 0, start X
                            ' 10 and end X 20 give -10 and -20, so the ratio is 2. An end point on
                            ' the far side of the insertion point gives a negative ratio, which
                            ' mirrors that axis.
                            Dim distInitialX As Double = (realPoint.X - startPoint.X)
                            Dim distInitialY As Double = (realPoint.Y - startPoint.Y)
                            Dim distInitialZ As Double = (realPoint.Z - startPoint.Z)
                            Dim distEndX As Double = (realPoint.X - endPoint.X)
                            Dim distEndY As Double = (realPoint.Y - endPoint.Y)
                            Dim distEndZ As Double = (realPoint.Z - endPoint.Z)
                            ' A zero start distance yields Infinity, or NaN when the end distance
                            ' is also zero, and both are replaced by 1.0. With all points at Z 0,
                            ' the Z ratio is 0/0 and so keeps the current Z scale. An end exactly
                            ' at the insertion coordinate gives 0, which is also replaced by 1.0.
                            Dim XSdiff As Double = GetClearDouble(distEndX / distInitialX, 1.0)
                            Dim YSdiff As Double = GetClearDouble(distEndY / distInitialY, 1.0)
                            Dim ZSdiff As Double = GetClearDouble(distEndZ / distInitialZ, 1.0)

                            ' The ratio multiplies the existing scale, so repeated stretches
                            ' accumulate: ratio 2 on a current X scale of 1.5 gives 3. A product
                            ' that is zero, NaN or infinite falls back to the current scale of
                            ' that axis.
                            XSdiff = GetClearDouble((XSdiff * ret.ScaleFactors.X), ret.ScaleFactors.X)
                            YSdiff = GetClearDouble((YSdiff * ret.ScaleFactors.Y), ret.ScaleFactors.Y)
                            ZSdiff = GetClearDouble((ZSdiff * ret.ScaleFactors.Z), ret.ScaleFactors.Z)

                            ' Assigning ScaleFactors is the only change made to the reference, and
                            ' it is kept only by the commit that follows.
                            ret.ScaleFactors = New Scale3d(XSdiff, YSdiff, ZSdiff)

                            ' After the commit the transaction is disposed and ret is cleared, so
                            ' the next pass starts with a fresh pick.
                            trans.Commit()
                            trans.Dispose()

                            'neuen Zeichenvorgang initiieren
                            ret = Nothing

                        Else
                            trans.Dispose()

                            'keine neuen Eingaben
                            keepRunning = False
                        End If
                    Else
                        trans.Dispose()

                        'keine neuen Eingaben
                        keepRunning = False
                    End If

                Else
                    trans.Dispose()

                    'keine neuen Eingaben
                    keepRunning = False
                End If
            End While

        Catch ex As Exception
            ' Only the localized text is reported, without the exception object, and success
            ' becomes False.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Es ist ein Fehler beim Strecken/Skalieren des Blockes aufgetreten.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("An error occured while stretching/scaling the block.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            End If
            success = False
        Finally
            '--- DISPOSE PLACEHOLDERS
            If Not trans Is Nothing Then
                trans.Dispose()
            End If

            If Not lockDoc Is Nothing Then
                lockDoc.Dispose()
            End If

            ret = Nothing
        End Try


        Return success
    End Function
    ''' <summary>
    ''' get/select block reference
    ''' </summary>
    ''' <param name="ta">transaction</param>
    ''' <param name="doc">document</param>
    ''' <returns>blockreference</returns>
    Private Function GetBlock(ByVal ta As Transaction, ByVal doc As Document) As BlockReference
        ' Returns Nothing for a cancelled pick, a non-block entity or any exception; in
        ' executeFunction each of these ends the loop.
        Dim ret As BlockReference = Nothing

        Try
            Dim msg As String = ""
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                msg = vbCrLf & "Block wählen: "
            Else
                msg = vbCrLf & "Select block: "
            End If

            ' The entity comes back opened for write in the caller's transaction, so
            ' executeFunction can change its scale directly.
            Dim ent As Entity = Me.SelectElement(doc, ta, msg)
            If Not ent Is Nothing AndAlso TypeOf ent Is BlockReference Then
                ret = ent
            End If

        Catch ex As Exception
        End Try

        Return ret
    End Function
    ''' <summary>
    ''' select an element
    ''' </summary>
    ''' <param name="doc">document</param>
    ''' <param name="ta">transaction</param>
    ''' <param name="message">message to show on selection</param>
    ''' <returns>entity</returns>
    Private Function SelectElement(ByVal doc As Document, ByVal ta As Transaction, Optional ByVal message As String = "Wählen Sie ein Element aus: ") As Entity
        Dim ret As Entity = Nothing

        Try
            ' Both a document and a transaction are required. Without either, the method shows no
            ' prompt and returns Nothing.
            If Not doc Is Nothing And Not ta Is Nothing Then
                ' The AutoCAD internal utilities move focus to the drawing view before the prompt
                ' and post the command prompt again afterwards.
                Call Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView()
                Dim res As PromptEntityResult = doc.Editor.GetEntity(message)
                Call Autodesk.AutoCAD.Internal.Utils.PostCommandPrompt()
                ' A cancelled prompt leaves the result's ObjectId at its default null value, so
                ' nothing is opened and Nothing is returned.
                If res.ObjectId <> Nothing Then
                    ret = ta.GetObject(res.ObjectId, OpenMode.ForWrite)
                End If
            End If

        Catch ex As Exception
        End Try

        Return ret
    End Function
    ''' <summary>
    ''' getting the real value from possible incorrect values in dwg
    ''' </summary>
    ''' <param name="doub">possible incorrect value</param>
    ''' <param name="defaultValue">the new default value (if upper is incorrect)</param>
    ''' <returns>a clear double value</returns>
    Private Function GetClearDouble(ByVal doub As Double, Optional defaultValue As Double = 1) As Double
        Dim ret As Double = doub

        ' Zero, NaN and either infinity are all replaced by defaultValue. Every other value,
        ' including negatives, passes through unchanged.
        If Double.IsNaN(doub) Or Double.IsInfinity(doub) Or doub = 0 Then
            ret = defaultValue
        End If

        Return ret
    End Function


#End Region

#Region "Define local function ConfigBrowsables"
#Region "no configbrowsables"


#End Region

#End Region

End Class

Imports CBox_BASE.CBoxBase
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports System.ComponentModel
Imports System.Drawing
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports CBoxToolsCAD
''' <summary>
''' Closes every open polyline of the three polyline kinds found on layers that match a user filter.
''' The LayerName property holds the filter, and executeFunction turns it into a selection set. It
''' opens the hits for read and reopens only the open ones for write to set Closed. All work runs
''' under a document lock in one transaction; any exception aborts it and reports a message in
''' German or English depending on the language code. The constructor and icon overrides supply tree
''' icons, and the text properties switch language the same way.
''' </summary>
<System.Serializable>
Public Class AcScriptObjects_ClosePolys
    Inherits CBox_BASE.CBoxBase

#Region "fields"
    ''' <summary>
    ''' Empty means no filter was set; executeFunction replaces empty or Nothing with '*' before
    ''' selecting.
    ''' </summary>
    Private pLayerName As String = ""

    Private pUserDef_FunctionTreeIconImageSmall As System.Drawing.Image = Nothing
    Private pUserDef_FunctionTreeIconImageLarge As System.Drawing.Image = Nothing
#End Region

#Region "constructor starter sub"
    ''' <summary>
    ''' Loads both tree icons from embedded resources; a failing lookup is swallowed and leaves that
    ''' icon Nothing.
    ''' </summary>
    Public Sub New()
        If pUserDef_FunctionTreeIconImageSmall Is Nothing Then
            Try
                pUserDef_FunctionTreeIconImageSmall = My.Resources.PLINEcloseByLayer_16x16
            Catch ex As Exception
            End Try
        End If
        If pUserDef_FunctionTreeIconImageLarge Is Nothing Then
            Try
                pUserDef_FunctionTreeIconImageLarge = My.Resources.PLINEcloseByLayer_32x32

            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region

#Region "browsable properties"

    <System.ComponentModel.Browsable(True)>
    <System.Xml.Serialization.XmlIgnore>
    <DisplayName(vbTab & vbTab & "Function Tree-IconImage small")>
    <Description("Icon for function/node in tree")>
    <Category("Global")>
    <System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageSmall As Image
        Get
            Return pUserDef_FunctionTreeIconImageSmall
        End Get
        Set(value As Image)
            Dim imgOld = pUserDef_FunctionTreeIconImageSmall
            pUserDef_FunctionTreeIconImageSmall = value
            ' The image is stored both locally and in the base class, so the getter and the base
            ' class return the same icon.
            MyBase.UserDef_FunctionTreeIconImageSmall = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.Xml.Serialization.XmlIgnore>
    <DisplayName(vbTab & vbTab & "Function Tree-IconImage small")>
    <Description("Icon for function/node in tree (preview in popup)")>
    <Category("Global")>
    <System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageLarge As Image
        Get
            Return pUserDef_FunctionTreeIconImageLarge
        End Get
        Set(value As Image)
            Dim imgOld = pUserDef_FunctionTreeIconImageLarge
            pUserDef_FunctionTreeIconImageLarge = value
            MyBase.UserDef_FunctionTreeIconImageLarge = value
        End Set
    End Property

#End Region

#Region "public properties"
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Any language code starting with 'DE', in any letter case, gives German text; every
            ' other code gives English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Polylinien schließen"
            Else
                Return "Close polylines"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Polylinien schließen (über definierbaren Layerfilter)"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Close polylines (matching to layer-filter)"
            End If
        End Get

    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Polylinien schließen"
            Else
                Return "Close polylines"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds the long help text as an intro sentence, a blank line and then the filter syntax
    ''' note, in the language chosen by the same DE test.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim ret As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            ret = "Diese Funktion schließt Polylinien vom Typ Polylinie (LWPolyline), 2D-Polylinie und 3D-Polylinie."
            ret += vbCrLf
            ret += vbCrLf & "Der Layernamen-Filter kann ein einfacher Name sein, oder durch Mehrfachangaben definiert (in diesem Fall sollten die Namen durch ';' getrennt sein (bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden."

        Else
            ret = "This function closes polylines of type Polyline (LWPolyline), 2D-Polyline as well as 3D-Polyline."
            ret += vbCrLf
            ret += vbCrLf & "This filter can have single names as well as multiple names separated by ';' and can also contain wild-char ';' and '?'."
        End If
        Return ret
    End Function
#End Region

#Region "initialisation"
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim ret As Boolean = False
        Try
            ret = True
        Catch ex As Exception
        End Try
        Return ret
    End Function
#End Region

#Region "Functions"

    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim ret As Boolean = True
        Dim trans As Transaction = Nothing
        Dim lock As DocumentLock = Nothing
        ' This also writes '*' back into the field, so LayerName reads '*' after a run that
        ' started with an empty value.
        If String.IsNullOrEmpty(pLayerName) Then pLayerName = "*"
        Try
            lock = AcadDoc.LockDocument()
            trans = AcadDoc.Database.TransactionManager.StartTransaction()

            ' Users separate names with ';'. The filter is rebuilt with ',', which AutoCAD
            ' wildcard patterns treat as alternatives; e.g. 'WALL*;DOOR' becomes 'WALL*,DOOR'.
            Dim filter_layer As String = pLayerName.Replace(";", ",")
            ' Catches a whitespace-only setting such as '  ', which passed the empty check above.
            If String.IsNullOrWhiteSpace(filter_layer) Then filter_layer = "*"
            Dim sset As SelectionSet = TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, filter_layer, True, False, "")
            If sset IsNot Nothing AndAlso sset.GetObjectIds.Length > 0 Then
                ' Every selected entity is opened read-only; write access is requested only for
                ' those that need changing.
                Dim objs As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(sset, trans, OpenMode.ForRead)
                For Each ent As Autodesk.AutoCAD.DatabaseServices.Entity In objs
                    ' The match is on the exact runtime type, so only these three polyline classes
                    ' are touched and every other entity in the selection is ignored.
                    Select Case ent.GetType
                        Case GetType(Polyline)
                            Dim pl = DirectCast(ent, Polyline)
                            ' Polylines that are already closed are skipped, so they are never
                            ' opened for write.
                            If Not pl.Closed Then
                                DirectCast(trans.GetObject(ent.ObjectId, OpenMode.ForWrite), Polyline).Closed = True
                            End If
                        Case GetType(Polyline2d)
                            Dim pl = DirectCast(ent, Polyline2d)
                            If Not pl.Closed Then
                                DirectCast(trans.GetObject(ent.ObjectId, OpenMode.ForWrite), Polyline2d).Closed = True
                            End If
                        Case GetType(Polyline3d)
                            Dim pl = DirectCast(ent, Polyline3d)
                            If Not pl.Closed Then
                                DirectCast(trans.GetObject(ent.ObjectId, OpenMode.ForWrite), Polyline3d).Closed = True
                            End If
                    End Select
                Next
            End If
            ' Commits every change at once. An exception before this line leaves the transaction
            ' uncommitted, and disposing it in Finally discards all closings.
            trans.Commit()
            ret = True
        Catch ex As Exception
            ' The message language follows the same DE test; ret False tells the host that the run
            ' failed.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler beim Schließen von Polyline(n)", ex, TORTERIOMessaging.MsgTypes.Default, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Error closing polyline(s)", ex, TORTERIOMessaging.MsgTypes.Default, False, Nothing)
            End If

            ret = False
        Finally
            ' The transaction is released before the lock, in the reverse of the order they were
            ' acquired.
            If trans IsNot Nothing Then trans.Dispose()
            If lock IsNot Nothing Then lock.Dispose()
        End Try
        Return ret
    End Function

#End Region

#Region "Script Function Parameters"

    <System.ComponentModel.Browsable(True)>
    <DisplayName("Layername")>
    <Description("Layername(s) of polylines to close, multiple names can be defined by separting them by ';', wildchars allowed." & vbCrLf &
                 "Layername von Polylinien, die zu schließen sind. Mehrfachangaben bitte durch ';' trennen, Wildchar zulässig.")>
    <Category("Function-Details")>
    Public Property LayerName As String
        Get
            Return pLayerName
        End Get
        Set(value As String)
            ' The value is stored as given, without trimming; blank values are normalised only
            ' when the function runs.
            pLayerName = value
        End Set
    End Property


#End Region

End Class

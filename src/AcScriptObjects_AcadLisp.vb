' Runs a user-entered LISP expression in AutoCAD as one script step. executeFunction wraps the
' stored text in a single progn form, attaches a LispEnded handler and sends the text as a
' command. isActive then stays True until the handler fires and detaches itself, so a caller can
' poll it to know when the LISP has finished. The handler is attached to the document the
' connection reports as current, not to the AcadDoc argument, and that document is kept so the
' handler is removed from the same one. If sending fails, the handler is removed at once.
#If CONFIG <> "Libre" Then

Imports CBox.EnumTools
Imports CBox.CBoxBase
Imports CBox.CBoxConstants
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Script execution of lisp commands
''' </summary>
<Serializable()>
Public Class AcScriptObjects_AcadLisp
    Inherits CBoxBase

    Private pLispStr As String = ""
    ''' <summary>
    ''' Set only while the LispEnded handler is attached. It stops addEventHandler from attaching
    ''' twice and is the value isActive returns.
    ''' </summary>
    Private pEventHandlerActive As Boolean = False
    ' The document whose LispEnded the handler is attached to, so it is removed there.
    <NonSerialized()> Private pEventHandlerDoc As Document

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Lisp Aufruf"
            Else
                Return "Lisp Call"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return AcScriptItemGroupName & ": " & vbCrLf & "Lisp Aufruf, führt ein Lisp-Statement aus"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Lisp Function Call, executes lisp statements"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Lisp Aufruf"
            Else
                Return "Lisp Call"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strReturn As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            strReturn = "Diese Funktion startet ein LISP-Statement."
        Else
            strReturn = "This function starts a LISP statement"
        End If
        Return strReturn
    End Function

    ''' <summary>
    ''' Nothing in the Try can throw, so this always returns True.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim returnValue As Boolean = False

        Try

            returnValue = True
        Catch ex As Exception
            Dim e As Exception = ex
        End Try

        Return returnValue
    End Function

    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        '========= Variable declaration =================
        Dim returnValue As Boolean = False

        '======== Transaction start =====================
        Try

            ' Worked example: "(setq a 1);(princ a);;" loses both trailing semicolons and is
            ' wrapped to "(progn (setq a 1);(princ a));". Each of its two semicolons then becomes
            ' a carriage return, one between the two statements and one after the closing
            ' parenthesis.
            Dim strLisp As String = LispStr

            'some house-keeping to avoid ());) at the end of the string
            While strLisp.EndsWith(";")
                strLisp = Microsoft.VisualBasic.Left(strLisp, strLisp.Length - 1)
            End While

            'adding an clarification to avoid use of ")" within the lisp statement
            strLisp = "(progn " & strLisp & ");"

            ' Every semicolon is replaced, not just the separators, so the one appended above
            ' becomes the carriage return that ends the command line; a semicolon inside a LISP
            ' string literal is replaced as well.
            If strLisp.Contains(";") Then
                strLisp = strLisp.Replace(";", vbCr)
            End If

            If strLisp.EndsWith(vbCr) = False Then
                strLisp &= vbCr
            End If

            'add event handler for returning automatically
            addEventHandler()

            'Send the command here
            '==============================
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand(strLisp)

            '=====Finish =========
            returnValue = True

        Catch ex As Exception
            ' Detaching here keeps isActive from staying True when the command was never sent.
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error occured during 'executeFunction' / Fehler bei der Durchführung von 'executeFunction'", ex)
            removeEventHandler()
            returnValue = False
        Finally

        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' True from the moment executeFunction attaches the handler until LispEnded fires or sending
    ''' fails.
    ''' </summary>
    Public Overrides ReadOnly Property isActive As Boolean
        Get
            Return pEventHandlerActive
        End Get
    End Property


    '  +++++++++++++++++++++++++++++++++++++++++++++++++++++
    '  add, remove and proc EventHandler
    Private Sub addEventHandler()
        ' A second call while a LISP call is still running reuses the existing handler instead of
        ' subscribing again.
        If Not pEventHandlerActive Then
            pEventHandlerDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            AddHandler pEventHandlerDoc.LispEnded, AddressOf Me.CommandEndReached
            pEventHandlerActive = True
        End If
    End Sub

    Private Sub removeEventHandler()
        If pEventHandlerActive Then
            ' Uses the stored document, which need not still be the current one.
            RemoveHandler pEventHandlerDoc.LispEnded, AddressOf Me.CommandEndReached
            pEventHandlerActive = False
        End If
    End Sub

    ''' <summary>
    ''' Fires on that document's LispEnded; detaching here is what turns isActive back to False.
    ''' </summary>
    Private Sub CommandEndReached(sender As Object, e As EventArgs)
        Debug.Print("QuiescentReached.")
        removeEventHandler()
    End Sub
    '  ---------------------------------------------------------------

    ''' <summary>
    ''' The LISP statement(s) to be run
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Lisp-Befehl")>
    <System.ComponentModel.Description("Lisp-Befehl")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property LispStr() As String
        Get
            Return pLispStr
        End Get
        Set(ByVal value As String)
            pLispStr = value
        End Set
    End Property

    Public Sub New()

    End Sub

End Class
#End If

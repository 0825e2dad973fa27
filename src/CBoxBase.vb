''' <summary>
''' Base of every script object: the host lists it by group and display name, lets the user set its
''' public properties and runs initAssembly, then executeFunction on the active drawing.
''' </summary>
<Serializable()> Public MustInherit Class CBoxBase

    Protected pRibbonIconsFolderEvaluated As Boolean = False
    Protected pRibbonIconsFolder As String = ""
    Protected pRibbonIconsFolderValid As Boolean = False
    Private pIconSmall As Image = Nothing
    Private pIconLarge As Image = Nothing

    Public Sub New()
    End Sub

    ''' <summary>Two-letter code of the user interface language, e.g. "de" or "en".</summary>
    Public Shared ReadOnly Property LanguageCodeShort As String
        Get
            Return Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName
        End Get
    End Property

    ''' <summary>Index into the language tables: 1 for German, 0 for English (every other language).</summary>
    Public Shared ReadOnly Property LanguageCodeAsInt As Integer
        Get
            Return If(LanguageCodeShort.ToUpper.StartsWith("DE"), 1, 0)
        End Get
    End Property

    Public Overridable ReadOnly Property AcScriptItemName As String
        Get
            Return Me.GetType.Name
        End Get
    End Property
    Public Overridable ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            Return AcScriptItemName
        End Get
    End Property
    Public Overridable ReadOnly Property AcScriptItemDescription As String
        Get
            Return ""
        End Get
    End Property
    Public Overridable ReadOnly Property AcScriptItemGroupName As String
        Get
            Return ""
        End Get
    End Property
    Public Overridable ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overridable Function AcScriptItemDescriptionsLong() As String
        Return AcScriptItemDescription
    End Function

    ''' <summary>Companies the host offers the step to ("*" = all); data for the host only.</summary>
    Public Overridable ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "*"
        End Get
    End Property
    Public Overridable ReadOnly Property DateFunctionIntroduction As String
        Get
            Return ""
        End Get
    End Property
    Public Overridable ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return ""
        End Get
    End Property
    ''' <summary>The licence module this step belongs to, asked by IsActivated.</summary>
    Public Overridable ReadOnly Property TORTERIORegAppName As String
        Get
            Return "CBox"
        End Get
    End Property
    Public Overridable ReadOnly Property TORTERIORegAppID As String
        Get
            Return ""
        End Get
    End Property
    ''' <summary>True while the step still works after executeFunction returned (the host waits).</summary>
    Public Overridable ReadOnly Property isActive As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property isOutdated As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property UserDef_RibbonIconFilename As String
        Get
            Return ""
        End Get
    End Property

    <Xml.Serialization.XmlIgnore()>
    Public Overridable Property UserDef_FunctionTreeIconImageSmall As Image
        Get
            Return pIconSmall
        End Get
        Set(value As Image)
            pIconSmall = value
        End Set
    End Property
    <Xml.Serialization.XmlIgnore()>
    Public Overridable Property UserDef_FunctionTreeIconImageLarge As Image
        Get
            Return pIconLarge
        End Get
        Set(value As Image)
            pIconLarge = value
        End Set
    End Property

    Public Overridable Function initAssembly(ByVal Path As String) As Boolean
        Return True
    End Function
    Public MustOverride Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean

    ''' <summary>Licence check: asks the licence service for this step's module.</summary>
    Public Function IsActivated(ByVal asm As Reflection.Assembly) As Boolean
        Return Licensing.LicenceService.IsActivated(TORTERIORegAppName, TORTERIORegAppID)
    End Function

End Class

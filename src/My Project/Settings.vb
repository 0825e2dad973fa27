Namespace My

    ''' <summary>The settings of the script objects: the appSettings of the host program's .config
    ''' file, read once; a value set here lasts for the run.</summary>
    Friend NotInheritable Class MySettings

        Public Shared ReadOnly Property [Default] As New MySettings

        ''' <summary>The template drawing that layers, styles and blocks are brought in from ("" = none).</summary>
        Public Property TemplateDWG As String = If(Global.System.Configuration.ConfigurationManager.AppSettings("TemplateDWG"), "")
        ''' <summary>The folder of block drawings (one drawing a block, named like it; "" = none).</summary>
        Public Property BlockFolder As String = If(Global.System.Configuration.ConfigurationManager.AppSettings("BlockFolder"), "")

        ''' <summary>Nothing to write: the settings come from the host program's .config file.</summary>
        Public Sub Save()
        End Sub

    End Class

    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module

End Namespace

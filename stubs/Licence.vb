' Stand-in for the maker's licence service, which is not available here: it always refuses.
Namespace Licensing

    Public NotInheritable Class LicenceService
        ''' <summary>Whether the module registered as regAppName / regAppId is activated: never.</summary>
        Public Shared Function IsActivated(regAppName As String, regAppId As String) As Boolean
            Return False
        End Function
    End Class

End Namespace

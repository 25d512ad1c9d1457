' Stand-in for the licence server, which cannot be had here: it refuses every module, always.
' No key, setting or date changes its answer.
Namespace LicenceServerStandIn

    Public Module LicenceServer
        ''' <summary>Whether the module (registered application name and id) is licensed for the assembly: never.</summary>
        Public Function IsModuleActivated(regAppName As String, regAppId As String, assemblyName As String) As Boolean
            Return False
        End Function
    End Module

End Namespace

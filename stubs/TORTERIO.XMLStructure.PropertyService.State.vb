' Stand-in for the host platform's application property service (PropertyService): where the
' platform reads its property files, this one keeps the folders and application name it is given
' and logs that it loaded them.
Namespace TORTERIO.XMLStructure

    Partial Public Class PropertyService
        Public Shared Property Initialized As Boolean
        Public Shared Property DataDirectory As String
        Public Shared Property ConfigDirectory As String
        Public Shared Property ApplicationName As String

        Public Shared Sub InitializeService(dataDirectory As String, configDirectory As String, applicationName As String)
            PropertyService.DataDirectory = dataDirectory
            PropertyService.ConfigDirectory = configDirectory
            PropertyService.ApplicationName = applicationName
            Initialized = True
        End Sub

        Public Shared Sub Load()
            log4net.LogManager.GetLogger(GetType(PropertyService)).Info(String.Format("Properties of {0} loaded from {1}", ApplicationName, ConfigDirectory))
        End Sub
    End Class

End Namespace

' Stand-in for the host platform's settings service TORTERIO.XMLStructure.PropertyService: keeps the
' folders and application name it is initialised with; Load marks it initialised (there is no
' settings store here).
Namespace TORTERIO.XMLStructure
    Partial Public Class PropertyService
        Public Shared Property Initialized As Boolean
        Public Shared Property DataDirectory As String
        Public Shared Property ConfigDirectory As String
        Public Shared Property ApplicationName As String

        Public Shared Sub InitializeService(dataDir As String, configDir As String, appName As String)
            DataDirectory = dataDir
            ConfigDirectory = configDir
            ApplicationName = appName
        End Sub

        Public Shared Sub Load()
            log4net.LogManager.GetLogger(GetType(PropertyService)).Info(String.Format("Properties of {0} from {1}", ApplicationName, ConfigDirectory))
            Initialized = True
        End Sub
    End Class
End Namespace

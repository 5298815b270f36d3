' Stand-in for the host platform's PropertyService (application settings of the named application,
' loaded once per process). It keeps the folders and application name it is given; Load takes the
' process's appSettings as the properties.
Imports System.Configuration

Namespace TORTERIO.XMLStructure
    Partial Public Class PropertyService
        Private Shared ReadOnly s_Properties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Shared ReadOnly Property Initialized As Boolean
        Public Shared ReadOnly Property DataDirectory As String
        Public Shared ReadOnly Property ConfigDirectory As String
        Public Shared ReadOnly Property ApplicationName As String

        Public Shared Sub InitializeService(dataDirectory As String, configDirectory As String, applicationName As String)
            _DataDirectory = dataDirectory
            _ConfigDirectory = configDirectory
            _ApplicationName = applicationName
            _Initialized = True
        End Sub

        Public Shared Sub Load()
            For Each key As String In ConfigurationManager.AppSettings.AllKeys
                s_Properties(key) = ConfigurationManager.AppSettings(key)
            Next
            log4net.LogManager.GetLogger(GetType(PropertyService)).Info(String.Format("{0}: {1} properties loaded", ApplicationName, s_Properties.Count))
        End Sub
    End Class
End Namespace

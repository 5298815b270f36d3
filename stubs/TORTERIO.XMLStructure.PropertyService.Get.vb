' Stand-in for PropertyService.Get of the host platform's application property service: where
' the platform reads its property files, this one reads the host's appSettings (the key as it
' is given); a key that is not set gives the caller's default.
Namespace TORTERIO.XMLStructure

    Partial Public Class PropertyService

        Public Shared Function [Get](Of T)(key As String, defaultValue As T) As T
            Dim value As String = System.Configuration.ConfigurationManager.AppSettings(key)
            If value Is Nothing Then Return defaultValue
            Return CType(Convert.ChangeType(value, GetType(T)), T)
        End Function
    End Class

End Namespace

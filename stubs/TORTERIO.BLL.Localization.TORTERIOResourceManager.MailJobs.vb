' Stand-in for the host platform's TORTERIO.BLL.Localization.TORTERIOResourceManager: Initialize
' records the culture the platform's texts are to be given in.
Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.Localization

    Partial Public Class TORTERIOResourceManager
        Public Shared Property Culture As CultureInfo = CultureInfo.InvariantCulture

        Public Shared Sub Initialize(ds As TORTERIODataSource, cultureName As String, resources As Object)
            Culture = CultureInfo.GetCultureInfo(cultureName)
            log4net.LogManager.GetLogger(GetType(TORTERIOResourceManager)).Info("Resources: culture " & Culture.Name)
        End Sub
    End Class

End Namespace

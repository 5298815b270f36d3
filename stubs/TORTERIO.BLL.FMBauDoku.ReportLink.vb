' Stand-in for the host platform's TORTERIO.BLL.FMBauDoku: the construction-documentation (Baudoku)
' report. The report engine is stood in for by writing a text report (named and filled from the
' parameter) into the parameter's ReportPath; the link is that file's URI.
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL.Baudoku

Namespace TORTERIO.BLL

    Partial Public Class FMBauDoku

        ''' <summary>Draws the report for the parameter's projects and filters and returns its link.</summary>
        Public Shared Function GetBauDokuReportLink(ds As TORTERIODataSource, p As BaudokuReportParam) As String
            IO.Directory.CreateDirectory(p.ReportPath)
            Dim path As String = IO.Path.GetFullPath(IO.Path.Combine(p.ReportPath, String.Format("Baudoku_{0}_{1:yyyyMMddHHmmss}.txt", p.ErstellerID, DateTime.Now)))
            IO.File.WriteAllLines(path, {"Bericht Baudoku", "Ersteller: " & p.ErstellerID & " " & p.ErstellerName, "Vorlage: " & p.TemplatePath,
                                         "Projekte: " & String.Join(", ", p.FMSProjectIDs), "Auftragsstatus: " & String.Join(", ", p.AuftragStatus),
                                         "Maengelarten: " & String.Join(", ", p.MangelArtUIDs)})
            log4net.LogManager.GetLogger(GetType(FMBauDoku)).Info("Report written: " & path)
            Return New Uri(path).AbsoluteUri
        End Function
    End Class

End Namespace

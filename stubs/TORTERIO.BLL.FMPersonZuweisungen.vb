' Stand-in for the host platform's person assignments (TORTERIO.BLL.FMPersonZuweisungen): what is
' still assigned to persons, per module (orders in ATV_AUFTRAG, keys in T_SA_SCHLUESSEL_PERSON).
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMPersonZuweisungen

        Public Enum Zuweisungsmodul
            Auftragsmanagement
            SchluessselManagement
        End Enum

        Public Enum ZuweisungsmodulOption
            AuftragStatusNumsToExclude
            SchluesselManagementGetOnlySchluessel
        End Enum

        ''' <summary>
        ''' One row (pnr, Modul, Bezeichnung) per order whose handler (PNR) is one of the persons and
        ''' whose StatusNum is not excluded, and per key or cylinder held by one of them (keys only
        ''' when that option is set).
        ''' </summary>
        Public Shared Function GetZuweisungenPers(ds As TORTERIODataSource, pnrs As List(Of String), options As Dictionary(Of Zuweisungsmodul, Dictionary(Of ZuweisungsmodulOption, String))) As DataTable
            Dim result As New DataTable("Zuweisungen")
            result.Columns.Add("pnr")
            result.Columns.Add("Modul")
            result.Columns.Add("Bezeichnung")
            For Each entry In options
                Dim opts = If(entry.Value, New Dictionary(Of ZuweisungsmodulOption, String))
                Select Case entry.Key
                    Case Zuweisungsmodul.Auftragsmanagement
                        Dim excluded = If(If(opts.ContainsKey(ZuweisungsmodulOption.AuftragStatusNumsToExclude), opts(ZuweisungsmodulOption.AuftragStatusNumsToExclude), Nothing), "").Split(";"c).Select(Function(s) s.Trim()).ToList()
                        For Each r As DataRow In ds.RunQuery("SELECT PNR, Auftragsnummer, StatusNum FROM ATV_AUFTRAG").Rows
                            If pnrs.Contains(Convert.ToString(r("PNR"))) AndAlso Not excluded.Contains(Convert.ToString(r("StatusNum"))) Then
                                result.Rows.Add(r("PNR"), entry.Key.ToString(), "Auftrag " & Convert.ToString(r("Auftragsnummer")))
                            End If
                        Next
                    Case Zuweisungsmodul.SchluessselManagement
                        Dim onlyKeys = opts.ContainsKey(ZuweisungsmodulOption.SchluesselManagementGetOnlySchluessel)
                        For Each r As DataRow In ds.RunQuery("SELECT PNR, Bezeichnung, Typ FROM T_SA_SCHLUESSEL_PERSON").Rows
                            If pnrs.Contains(Convert.ToString(r("PNR"))) AndAlso (Not onlyKeys OrElse Convert.ToString(r("Typ")) = "Schluessel") Then
                                result.Rows.Add(r("PNR"), entry.Key.ToString(), Convert.ToString(r("Typ")) & " " & Convert.ToString(r("Bezeichnung")))
                            End If
                        Next
                End Select
            Next
            Return result
        End Function
    End Class

End Namespace

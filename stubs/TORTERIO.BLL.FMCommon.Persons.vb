' Stand-in for the person, ID and date helpers of the host platform's TORTERIO.BLL.FMCommon: persons are
' rows of T_FMS_Person (PNR, IDENT, DSTNRZK, EMAIL), users rows of ixuser (ID, PNR, Name), read from
' the data source handed in. TranslateRKVID names a property through FMLiegenschaftsLayer.
Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMCommon

        ''' <summary>The e-mail addresses of the ";"-separated PNRs, joined by ";". A PNR without a
        ''' person or address is named in errorText. withEmpty keeps a ";" for each of them.</summary>
        Public Shared Function GetEmailFromPNR(ds As TORTERIODataSource, pnrs As String, Optional withEmpty As Boolean = False, Optional ByRef errorText As String = Nothing) As String
            Dim mails As New List(Of String)
            For Each pnr As String In If(pnrs, "").Split(";"c).Select(Function(p) p.Trim()).Where(Function(p) p <> "")
                Dim t As DataTable = ds.RunQuery("SELECT PNR, EMAIL FROM T_FMS_Person WHERE PNR=@pnr", ds.GetNewParameter("@pnr", pnr))
                Dim row As DataRow = t.Select().FirstOrDefault(Function(r) FMPerson.SamePnr(r, pnr))
                Dim mail As String = If(row Is Nothing OrElse Not t.Columns.Contains("EMAIL"), "", Convert.ToString(row("EMAIL")))
                If mail = "" Then
                    errorText &= String.Format(CultureInfo.InvariantCulture, "Keine E-Mail-Adresse für PNR {0}. ", pnr)
                    If withEmpty Then mails.Add("")
                Else
                    mails.Add(mail)
                End If
            Next
            Return String.Join(";", mails)
        End Function

        ''' <summary>The e-mail addresses of the PNRs, joined by ";".</summary>
        Public Shared Function GetEmailsFromPNRs(ds As TORTERIODataSource, pnrs As String()) As String
            Return GetEmailFromPNR(ds, String.Join(";", pnrs))
        End Function

        ''' <summary>The PNR of user uid (ixuser), "" when unknown.</summary>
        Public Shared Function GetPNRbyUID(ds As TORTERIODataSource, uid As Integer) As String
            Dim row As DataRow = ds.GetFirstRow("SELECT ID, PNR FROM ixuser WHERE ID=@id", ds.GetNewParameter("@id", uid))
            Return If(row Is Nothing, "", Convert.ToString(row("PNR")))
        End Function

        ''' <summary>A property ID with its name ("001111 Rathaus"); the ID itself when unknown.</summary>
        Public Shared Function TranslateRKVID(ds As TORTERIODataSource, rkvId As String) As String
            Dim text As String = FMLiegenschaftsLayer.GetLiegDaten(ds, rkvId, True, False)
            Return If(text = "", rkvId, text)
        End Function

        ''' <summary>The X14 text of the day of value, time set to zero (yyyyMMdd000000).</summary>
        Public Shared Function ToX14DateNulled(value As DateTime) As String
            Return ToX14Date(value.Date)
        End Function
    End Class

End Namespace

' Stand-in for the host platform's X14 date helpers (TORTERIO.BLL.FMCommon, FMTerminLayer): an X14
' date is the text yyyyMMddHHmmss; a shorter text is read with zeros for the missing time part.
Imports System.Globalization

Namespace TORTERIO.BLL
    Partial Public Class FMCommon
        Public Shared Function ToX14Date(value As DateTime) As String
            Return value.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        End Function

        Public Shared Function FromX14Date(value As String) As DateTime
            Return DateTime.ParseExact(Left(value & "000000", 14), "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class FMTerminLayer
        ''' <summary>Nothing where the text is no X14 date.</summary>
        Public Shared Function FromX14Date(value As String) As DateTime?
            Dim result As DateTime
            If value IsNot Nothing AndAlso DateTime.TryParseExact(Left(value & "000000", 14), "yyyyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then Return result
            Return Nothing
        End Function
    End Class
End Namespace

' Stand-in for the host platform's TORTERIO.BLL.Exceptions.DataRowDataException: an import error
' about one data row; ShortMessage is the message without the row, which callers may prefix.
Namespace TORTERIO.BLL.Exceptions

    Partial Public Class DataRowDataException
        Inherits Exception

        Public Property ShortMessage As String
        Public ReadOnly Property Row As DataRow

        Public Sub New(message As String, row As DataRow, Optional inner As Exception = Nothing)
            MyBase.New(message & " " & String.Join("; ", row.Table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName & "=" & row(c).ToString())), inner)
            ShortMessage = message
            Me.Row = row
        End Sub
    End Class

End Namespace

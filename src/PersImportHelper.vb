' Helpers for person imports. Before rows are processed, a DataTable gets any missing columns,
' mostly constant or computed expression columns. Each field is then added to an insert or update
' parameter set, and on update only when it changed. A pension date that lies before the entry
' date is cleared.
Imports System.Data
Imports System.Data.SqlClient
Imports TORTERIO.BLL

Module PersImportHelper

    Public Sub CheckAndAddFields(dtImp As DataTable, identexpression As String)

        ' IDENT becomes a computed column from the caller's expression, so its value follows other
        ' columns and cannot be assigned directly.
        If Not dtImp.Columns.Contains("IDENT") Then

            'Add expression for Ident
            dtImp.Columns.Add("IDENT", GetType(System.String), identexpression)

        End If

        If Not dtImp.Columns.Contains("DVERNR") Then

            dtImp.Columns.Add("DVERNR", GetType(System.String), "'" & "1" & "'")

        End If

        If Not dtImp.Columns.Contains("PersType") Then

            dtImp.Columns.Add("PersType", GetType(System.String), 10)

        End If


        If Not dtImp.Columns.Contains("AbteilungsID") Then

            dtImp.Columns.Add("AbteilungsID", GetType(System.String), "'000000'")

        End If


        If Not dtImp.Columns.Contains("VONDAT") Then

            dtImp.Columns.Add("VONDAT", GetType(System.String))

        End If

    End Sub

    Public Function AssignColumns(tInsUpd As InsertUpateManager, impRow As DataRow, tExistingPerson As DataRow, tPersonExists As Boolean, fieldName As String) As Boolean

        AssignColumns = False

        ' For an existing person a field is sent only if it changed, and PNR and DVERNR are never
        ' sent. For example, DBNull against a stored "A" is sent, while "A" against "A" is not.
        If tPersonExists Then

            'If DBNull <> -> Wert -> Speichern
            'DBNull <> Null Oder Null <> DBNull -> Speichern
            'Null = Null Oder Wert = Wert oder DBNull = DBNull -> Nicht mehr speichern

            If Not {"PNR", "DVERNR"}.Contains(fieldName.ToUpper) AndAlso ((IsDBNull(impRow(fieldName)) <> IsDBNull(tExistingPerson(fieldName))) OrElse (impRow(fieldName).ToString <> tExistingPerson(fieldName).ToString)) Then

                AssignColumns = True

                tInsUpd.AddDataParameter(fieldName, impRow(fieldName))

            End If

        Else

            ' A new person gets every field that is passed in, and the return value stays False.
            tInsUpd.AddDataParameter(fieldName, impRow(fieldName))

        End If

    End Function

    Public Function CheckPENSDT(dtImp As DataTable, impRow As DataRow) As DataRow

        Dim penstdt As DateTime = New Date
        Dim endat As DateTime = New Date

        If dtImp.Columns.Contains("PENSDT") AndAlso dtImp.Columns.Contains("EINDAT") AndAlso Not IsDBNull(impRow("PENSDT")) AndAlso Not IsDBNull(impRow("EINDAT")) Then

            ' Parsing uses Austrian German formats. A failed parse leaves the default DateTime.
            DateTime.TryParse(impRow("PENSDT"), Globalization.CultureInfo.GetCultureInfo("de-AT"), Globalization.DateTimeStyles.None, penstdt)
            DateTime.TryParse(impRow("EINDAT"), Globalization.CultureInfo.GetCultureInfo("de-AT"), Globalization.DateTimeStyles.None, endat)

            ' If EINDAT is later than PENSDT, PENSDT is cleared; an equal or earlier EINDAT keeps
            ' it.
            impRow("PENSDT") = If(endat > penstdt, Nothing, impRow("PENSDT"))

        End If

        CheckPENSDT = impRow

    End Function

End Module

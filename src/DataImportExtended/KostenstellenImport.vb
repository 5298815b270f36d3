' Synchronises the T_KOSTEN table with the rows returned by a configured stored procedure.
' ImportKostenstellen runs the procedure and loads the existing table rows. It wraps both sides in
' Kostenstelle objects and matches them by ID, relying on Kostenstelle's ID-only Equals and
' GetHashCode for the Join and the Except set differences. Matched rows are updated column by
' column, unmatched import rows are inserted through FMKostenLayer, and existing rows missing from
' the import are set inactive.
Imports TORTERIO.Common
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL

Namespace DataImportExtended

Public Module KostenstellenImport

    ''' <summary>
    ''' Holds one cost-center row; the constructor reads from both the procedure result and
    ''' T_KOSTEN, so both must use these column names.
    ''' </summary>
    Public Class Kostenstelle

        Public Property ID As String
        Public Property UGroup As String
        Public Property OGroup As String
        Public Property Name As String
        Public Property Verantwortliche As String
        Public Property Beschreibung As String
        Public Property Gueltigbis As DateTime
        Public Property Gueltigab As DateTime
        Public Property Bereich As String

        Public Sub New(dr As System.Data.DataRow)

            ID = dr("id").ToString
            UGroup = dr("ugroup").ToString
            OGroup = dr("ogroup").ToString
            Name = dr("Name").ToString

            ' Reads the responsible-person column under whichever spelling the row's table
            ' carries, 'verantwortliche' or 'verwantwortliche'; a table with neither throws.
            If dr.Table.Columns.Contains("verantwortliche") Then
                Verantwortliche = dr("verantwortliche").ToString
            Else
                Verantwortliche = dr("verwantwortliche").ToString
            End If

            Beschreibung = dr("beschreibung").ToString
            Gueltigbis = BLL.FMCommon.CheckDBNull(dr("gültigbis"), New DateTime(2199, 12, 31))
            Gueltigab = BLL.FMCommon.CheckDBNull(dr("gültigab"), New DateTime(1900, 1, 1))
            Bereich = dr("bereich").ToString

        End Sub

        ''' <summary>
        ''' Builds an update on T_KOSTEN keyed on this row's ID that contains only the columns
        ''' differing in other. For example, if only Name differs and fromSystem is False, only Name
        ''' is set; if nothing differs, no statement runs.
        ''' </summary>
        Public Sub UpdateFromOtherKostenstelle(ds As TORTERIODataSource, other As Kostenstelle, fromSystem As Boolean)

            Dim um As New TORTERIO.BLL.InsertUpateManager(ds, "T_KOSTEN")
            Dim _IsDirty = False

            If Me.UGroup <> other.UGroup Then
                um.AddDataParameter("ugroup", other.UGroup)
                _IsDirty = True
            End If

            If Me.OGroup <> other.OGroup Then
                um.AddDataParameter("OGroup", other.OGroup)
                _IsDirty = True
            End If

            If Me.Name <> other.Name Then
                um.AddDataParameter("Name", other.Name)
                _IsDirty = True
            End If

            If Me.Verantwortliche <> other.Verantwortliche Then
                ' Writes to the 'Verwantwortliche' spelling, whichever spelling the constructor
                ' read.
                um.AddDataParameter("Verwantwortliche", other.Verantwortliche)
                _IsDirty = True
            End If

            If Me.Beschreibung <> other.Beschreibung Then
                um.AddDataParameter("Beschreibung", other.Beschreibung)
                _IsDirty = True
            End If

            If Me.Gueltigbis <> other.Gueltigbis Then
                um.AddDataParameter("Gültigbis", other.Gueltigbis)
                _IsDirty = True
            End If

            If Me.Gueltigab <> other.Gueltigab Then
                um.AddDataParameter("Gültigab", other.Gueltigab)
                _IsDirty = True
            End If

            If Me.Bereich <> other.Bereich Then
                um.AddDataParameter("Bereich", other.Bereich)
                _IsDirty = True
            End If

            ' With fromSystem set, the row is flagged FromSystem and an update runs even when no
            ' other column changed.
            If fromSystem Then
                um.AddDataParameter("FromSystem", True)
                _IsDirty = True
            End If

            If _IsDirty Then
                um.AddWhereParameter("id", Me.ID)
                um.PerformUpdate()
            End If


        End Sub

        ''' <summary>
        ''' Hash and equality depend only on ID, so Join and Except treat objects built from
        ''' different tables as the same cost center.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Me.ID.GetHashCode
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean

            ' Comparing with any other type throws instead of returning False; obj.ID is resolved
            ' late-bound.
            If obj.GetType <> GetType(Kostenstelle) Then
                Throw New NotImplementedException
            End If

            Return obj.ID = Me.ID

        End Function


    End Class
    Public Sub ImportKostenstellen(ds As XMLStructure.TORTERIODataSource, procedures As DataTable, sender As TORTERIO.PM.BasicActivities.DataImport)

        ' An empty procedure name disables the import without logging anything.
        If sender.Import_KostenstellenMgmtListe = String.Empty Then Exit Sub

        sender.LogInfo("Beginne ImportKostenstellen Liste")

        If procedures.Select("name='" & sender.Import_KostenstellenMgmtListe & "'").Length <= 0 Then
            sender.LogInfo("Stored Procedure für Kostenstellenliste ist nicht vorhanden. (" & sender.Import_KostenstellenMgmtListe & ")")
            Exit Sub
        Else

            Dim dtStellenListe = ds.ExcecuteProcedureQuery(sender.Import_KostenstellenMgmtListe)

            If ProcedureHelpers.CheckImportCount("ImportKostenstellenListe", dtStellenListe, sender) Then

                ' If the result has a FromSystem column, only existing rows with fromsystem = 1
                ' are loaded, so unflagged rows are neither updated nor deactivated.
                Dim containsFromSystem = dtStellenListe.Columns.Contains("FromSystem")
                Dim query As String = "select * from T_KOSTEN"
                If containsFromSystem Then query &= " where fromsystem = 1"

                Dim al = ds.RunQuery(query)
                Dim exKostenstellenListe = al.AsEnumerable().Select(Function(dr) New Kostenstelle(dr))

                Dim importKostenstellenListe = dtStellenListe.AsEnumerable.Select(Function(dr) New Kostenstelle(dr))

                ' These queries are lazy: each loop below re-runs them over the already loaded
                ' DataTables, building fresh Kostenstelle objects each time.
                Dim joins = From exkost In exKostenstellenListe
                            Join impkost In importKostenstellenListe On exkost.ID Equals impkost.ID
                            Select New With {.exkost = exkost, .impkost = impkost}

                Dim newItemsQuery = importKostenstellenListe.Except(From imp In joins Select imp.impkost)
                ' Existing rows whose ID is absent from the import; passing the import side of the
                ' joins works because Except compares by ID.
                Dim removedItemsQuery = exKostenstellenListe.Except(From imp In joins Select imp.impkost)

                ' === Referenzliste aktualisieren
                For Each join As Object In joins
                    join.exkost.UpdateFromOtherKostenstelle(ds, join.impkost, containsFromSystem)
                Next

                ' === Neue Referenzliste hinzufügen
                For Each insert In newItemsQuery
                    BLL.FMKostenLayer.InsertKostenstelle(ds, insert.ID, insert.UGroup, insert.OGroup, insert.Name, insert.Verantwortliche, insert.Beschreibung, insert.Gueltigab, insert.Gueltigbis, insert.Bereich, False)
                    insert = Nothing
                Next

                ' === Nicht mehr benötigte auf Inaktiv schalten
                For Each remove In removedItemsQuery
                    BLL.FMKostenLayer.SetKostenstelleInactive(ds, remove.ID)
                Next

                sender.LogInfo("Ende ImportKostenstellen Liste")

            End If

        End If

    End Sub


End Module

End Namespace

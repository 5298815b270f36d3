Imports System.Workflow.Activities
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports TORTERIO.BLL
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.XMLStructure

''' <summary>
''' For every person returned by GetPersonsForEvents, raises "Abwesend" events for absence, exit or
''' retirement dates, and "ChangeDST" events when the department number differs. It reads no
''' workflow parameters.
''' </summary>
<Serializable>
Public Class CreateRechteEvents
    Inherits Activity

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        Dim configurationService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If Not configurationService Is Nothing Then

            '1. Get Datasource
            Dim dataSource As TORTERIODataSource = configurationService.GetOrCreateDatasource("FM")
            '2. Find all Persons to check
            Dim DT As DataTable = FMCommon.GetPersonsForEvents(dataSource)

            '5. Start creating Events for Persons
            If DT.Rows.Count > 0 Then
                For Each DROwnerPerson As DataRow In DT.Rows
                    ' The PNR is the key for both event types. The Person object is stored as the
                    ' event parameter and is later compared field by field.
                    Dim OwnerPerson As Person = New Person(DROwnerPerson("PNR"), DROwnerPerson("oldDSTNRZK"), DROwnerPerson("newDSTNRZK"), DROwnerPerson("ABWVON"), DROwnerPerson("ABWBIS"), DROwnerPerson("AUSDAT"), DROwnerPerson("PENSDT"))
                    'Create Event for Abwesend , change DST Status for User und Logiken anpassen für PMAdmin in PendingChanges!
                    'das Event ist aktiv wenn das AUSDAT in der Zukunft lieft, dann soll der Benutzer bereits deaktiviert werden


                    If DROwnerPerson("ABWVON") <> String.Empty OrElse DROwnerPerson("AUSDAT") <> String.Empty OrElse DROwnerPerson("PENSDT") <> String.Empty Then
                        'Beim Event anpassen achten, da ein person Abwesend Event auch die DST Nummern tragen muss!
                        If PMClient.GetRechteEventId(dataSource, "Abwesend", OwnerPerson.PNR) IsNot Nothing Then
                            'Ein Event ist vorhanden, prüfen ob die Date gleich sind
                            Dim bCreateEvent As Boolean = True
                            For Each drEventId As DataRow In PMClient.GetRechteEventIds(dataSource, "Abwesend", OwnerPerson.PNR).Rows
                                ' GetEventId from PMClient and compare the personObjects
                                Dim ExsistingEventPerson As Person = PMClient.GetEventParam(Of Person)(dataSource, drEventId("EventId"))
                                If ExsistingEventPerson.ABWVON = OwnerPerson.ABWVON AndAlso ExsistingEventPerson.ABWBIS = OwnerPerson.ABWBIS AndAlso ExsistingEventPerson.AUSDAT = OwnerPerson.AUSDAT AndAlso ExsistingEventPerson.PENSDT = OwnerPerson.PENSDT Then
                                    bCreateEvent = False
                                End If
                            Next
                            'Wenn bCretaeEvent True ist, dann wurden keine existierenden Events gefunden und Abort und neu anlegen
                            If bCreateEvent = True Then PMClient.CreateEventAbortExsisting(dataSource, "Rechte", "Abwesend", OwnerPerson.PNR, OwnerPerson, 0)
                        Else
                            'Kein Event vorhanden, A D D
                            PMClient.CreateEvent(dataSource, "Rechte", "Abwesend", OwnerPerson.PNR, OwnerPerson, 0)
                        End If
                    End If

                    'DSTANPassen
                    If DROwnerPerson("oldDSTNRZK") <> DROwnerPerson("newDSTNRZK") Then

                        Dim DR As DataTable = PMClient.GetRechteEventIds(dataSource, "ChangeDST", OwnerPerson.PNR)
                        If DR IsNot Nothing AndAlso DR.Rows.Count > 0 Then
                            'Event vorhanden
                            Dim bCreateEvent As Boolean = False
                            For Each drChange As DataRow In DR.Rows
                                Dim ExsistingEventPerson As Person = PMClient.GetEventParam(Of Person)(dataSource, drChange("EventID"))
                                If ExsistingEventPerson.oldDST = OwnerPerson.oldDST AndAlso ExsistingEventPerson.newDST = OwnerPerson.newDST Then
                                    bCreateEvent = True
                                    Exit For
                                End If
                            Next

                            If bCreateEvent = False Then
                                ' Unlike the absence branch, this uses CreateEvent rather than
                                ' CreateEventAbortExsisting.
                                PMClient.CreateEvent(dataSource, "Rechte", "ChangeDST", OwnerPerson.PNR, OwnerPerson, 0)
                            End If
                        Else
                            PMClient.CreateEvent(dataSource, "Rechte", "ChangeDST", OwnerPerson.PNR, OwnerPerson, 0)
                        End If

                    End If

                Next
            End If
        End If

        Return ActivityExecutionStatus.Closed
    End Function

End Class

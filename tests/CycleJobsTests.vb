' Rights, environment, waste and property-report cycles, on tests/data/cycles.
Public Class CycleJobsTests
    ''' <summary>
    ''' Every run in this class uses the "cycles" data folder.
    ''' </summary>
    Private Const Data As String = "cycles"

    ''' <summary>The composite with a child that marks TagData("Kind") when it runs.</summary>
    Private Function WithChild(Of T As CompositeActivity)(composite As T) As T
        ' The child writes "gelaufen" into the root's TagData("Kind"), so a Nothing there means
        ' the composite skipped its child.
        composite.Activities.Add(New Property2TagData() With {.Name1 = "Kind", .Value1 = "gelaufen"})
        Return composite
    End Function

    ''' <summary>
    ''' The returned action prepares the root as a Termin-type event with the given id, which the
    ''' Uwm jobs below run against.
    ''' </summary>
    Private Function Termin(eventId As String) As Action(Of BaseSequentialWorkflowActivity)
        Return Sub(root)
                   root.EventId = eventId
                   root.EventParamType = GetType(TORTERIO.BLL.PM.Parameters.Termin).AssemblyQualifiedName
               End Sub
    End Function

    <Fact>
    Public Sub RechteAbwesendRunsItsChildOnlyForAnAbsentSystemUser()
        Dim absent = WithChild(New RechteAbwesend() With {.PNR = "P1"})
        Assert.Equal("gelaufen", TestHost.Run(absent, Data).TagData("Kind"))
        ' P1 is absent from 1 to 28 February 2026, and Datum is the start of that absence in
        ' 14-digit form.
        Assert.Equal("Abwesenheit von 01.02.2026 bis 28.02.2026", absent.Meldung)
        Assert.Equal("20260201000000", absent.Datum)
        ' P2 leaves the company but is no system user: the child does not run.
        Dim leaving = WithChild(New RechteAbwesend() With {.PNR = "P2"})
        Assert.Null(TestHost.Run(leaving, Data).TagData("Kind"))
        ' Meldung is filled even though the child does not run.
        Assert.Equal("Austritt 30.06.2026", leaving.Meldung)
    End Sub

    <Fact>
    Public Sub RechteChangedSummarisesRightsAndProperties()
        Dim changed As New RechteChanged() With {.PNR = "P1"}
        TestHost.Run(changed, Data)
        ' The rights are joined with <br/>, and an empty line (<br/><br/>) separates them from the
        ' property line.
        Assert.Equal("Schlüsselverwaltung<br/>Aufträge freigeben<br/><br/>Liegenschaft 100200 Amtshaus Nord", changed.Meldung)
    End Sub

    <Fact>
    Public Sub RechteChangeDstRunsItsChildOnlyWhenTheDepartmentChanged()
        Dim params = Sub(root As BaseSequentialWorkflowActivity)
                         ' The same old and new department codes are given to both runs below.
                         root.EventParam = New Specialized.NameValueCollection From {{"oldDST", "BAU"}, {"newDST", "HT"}}
                     End Sub
        Dim moved = WithChild(New RechteChangeDst() With {.PNR = "P1"})
        Assert.Equal("gelaufen", TestHost.Run(moved, Data, params).TagData("Kind"))
        Assert.Equal({"Abteilung Hochbau", "bau@example.org"}, {moved.Orgbez, moved.DienstEmail})
        Dim same = WithChild(New RechteChangeDst() With {.PNR = "P2"})
        ' With identical parameters, P2 does not run the child, so the decision rests on the
        ' person's stored data as well as on EventParam.
        Assert.Null(TestHost.Run(same, Data, params).TagData("Kind"))
    End Sub

    <Fact>
    Public Sub UwmJobsReportStateAndRecipients()
        ' Although the type is UwmClosed, event EV-7 is still open.
        Dim open As New UwmClosed()
        Dim root = TestHost.Run(open, Data, Termin("EV-7"))
        Assert.Equal("Open", root.TagData("ItemState"))
        ' P2 has acknowledged, so only P1 is still asked.
        Assert.Equal("huber@example.org", open.BearbeiterEmails)
        Assert.Equal("technik@example.org", open.PostEmails)
        Dim closed As New UwmClosedLORVEMEX()
        Assert.Equal("Closed", TestHost.Run(closed, Data, Termin("EV-8")).TagData("ItemState"))
        ' ZuId 7 gives P2 as the appointment person and both people, joined with ";", for the
        ' reminder.
        Dim pnr As New UwmGetPNR() With {.ZuId = "7"}
        TestHost.Run(pnr, Data)
        Assert.Equal({"P2", "P1;P2"}, {pnr.TerminPNR, pnr.ErinnerungPNR})
    End Sub

    <Fact>
    Public Sub AbfallEingabePruefenRunsItsChildOnlyWhileTheSubmissionIsOpen()
        Dim openCheck = WithChild(New AbfallEingabePruefen() With {.Year = "2025"})
        ' Bereich and EventSenderId select the waste submission for property 100200.
        Dim root = TestHost.Run(openCheck, Data, Sub(r)
                                                     r.Bereich = "Abfallmanagement"
                                                     r.EventSenderId = "100200"
                                                 End Sub)
        Assert.Equal("gelaufen", root.TagData("Kind"))
        Assert.Equal({"P1", "huber", "Abteilung Haustechnik"}, {openCheck.BeaufPNR, openCheck.BeaufIdent, openCheck.DienststelleLongName})
        Dim closedCheck = WithChild(New AbfallEingabePruefen() With {.Year = "2025", .Quartal = "4"})
        ' Quarter 4 of 2025 is closed, so the child is skipped and SubmissionClosed is True.
        root = TestHost.Run(closedCheck, Data, Sub(r) r.EventSenderId = "100200")
        Assert.Null(root.TagData("Kind"))
        Assert.True(closedCheck.SubmissionClosed)
    End Sub

    <Fact>
    Public Sub FilterTextKeepsMatchingLines()
        ' The text is split on vbCr, a line is kept if it matches either pattern, and the kept
        ' lines are rejoined with vbCr.
        Dim filter As New FilterText() With {.Text = "Fehler A" & vbCr & "OK" & vbCr & "Warnung B", .RegexFilter1 = "^Fehler", .RegexFilter2 = "Warn"}
        TestHost.Run(filter, Data)
        Assert.Equal("Fehler A" & vbCr & "Warnung B", filter.Text)
        ' Without a usable pattern the text stays as it is.
        Dim noFilter As New FilterText() With {.Text = "Fehler A" & vbCr & "OK", .RegexFilter1 = "(unclosed"}
        TestHost.Run(noFilter, Data)
        Assert.Equal("Fehler A" & vbCr & "OK", noFilter.Text)
    End Sub

    <Fact>
    Public Sub NextCycleEventsAreCreatedUnlessExistingOrClosed()
        TestHost.Run(New WasteCreateWFNextY() With {.Year = "2025", .RkvId = "100200"}, Data)
        ' Year 2025 makes the job insert the waste event for 2026.
        Assert.Contains(TestHost.Statements(), Function(s) s.Contains("INSERT INTO T_PM_EVENT") AndAlso s.Contains("@bereich=Abfall") AndAlso s.Contains("2026"))
        ' 100300 already has its 2026 event.
        TestHost.Run(New WasteCreateWFNextY() With {.Year = "2025", .RkvId = "100300"}, Data)
        ' This check passes after the insert above, so the statement log holds only the latest
        ' run.
        Assert.DoesNotContain(TestHost.Statements(), Function(s) s.Contains("INSERT"))
        ' Quarter 4 of 2024 rolls over to quarter 1 of 2025; quarter 4 of 2025 is closed.
        TestHost.Run(New LIGInvCreateWFNextQ() With {.Year = "2024", .Quartal = "4", .RkvId = "100200"}, Data)
        Assert.Contains(TestHost.Statements(), Function(s) s.Contains("@bereich=ImmoReports") AndAlso s.Contains("<Quartal>1</Quartal>") AndAlso s.Contains("<Year>2025</Year>"))
        ' The quarter after Q3 2025 is Q4 2025, which is closed, so nothing is inserted.
        TestHost.Run(New LIGInvCreateWFNextQ() With {.Year = "2025", .Quartal = "3", .RkvId = "100200"}, Data)
        Assert.DoesNotContain(TestHost.Statements(), Function(s) s.Contains("INSERT"))
    End Sub

    <Fact>
    Public Sub SubmissionClosedJobsGiveStateAndContacts()
        Dim waste As New WasteManagementSubmissionClosed() With {.Year = "2025", .RkvId = "100300"}
        Dim inventory As New LIGInvSubmissionClosed() With {.Year = "2026", .Quartal = "1", .RkvId = "100200"}
        Dim root As New BaseSequentialWorkflowActivity()
        root.Activities.Add(waste)
        root.Activities.Add(inventory)
        ' Both jobs run under one root, in a single run.
        TestHost.Run(root, Data)
        Assert.True(waste.SubmissionClosed)
        Assert.Equal({"P2", "maier@example.org", "Bau", "bau@example.org"}, {waste.BeaufPNR, waste.BeaufEmail, waste.DienststelleName, waste.DienststelleEmail})
        ' Quarter 1 of 2026 is still open for 100200.
        Assert.False(inventory.SubmissionClosed)
        Assert.Equal("P1", inventory.BeaufPNR)
    End Sub
End Class

' Person and responsibility look-ups, run through the runtime stand-in on tests/data/person-lookups.
Public Class PersonLookupJobsTests
    ''' <summary>
    ''' Names the data set that every run in this class loads, both through RunAll and through the
    ''' direct TestHost.Run calls, so all jobs read the same fixture rows.
    ''' </summary>
    Private Const Data As String = "person-lookups"

    ''' <summary>
    ''' Adds the given activities as children of one sequential root, in argument order, so several
    ''' jobs share a single TestHost.Run; the tests then read each job's outputs from the instances
    ''' they passed in, not from the returned root.
    ''' </summary>
    Private Function RunAll(ParamArray activities As Activity()) As BaseSequentialWorkflowActivity
        Dim root As New BaseSequentialWorkflowActivity()
        For Each a In activities
            root.Activities.Add(a)
        Next
        Return TestHost.Run(root, Data)
    End Function

    <Fact>
    Public Sub GetEmpfFindsRecipientsByRkvIdAndGroupOrByHidUsers()
        ' The two ids share their first six characters, the length given in RkvIdsLength.
        Dim byRkv As New GetEmpf() With {.RkvIds = "100200-01;100200-02", .RkvIdsLength = 6, .Gruppen = "Hausverwaltung"}
        ' P3 is named in ExcludePNRs, and the assertion below expects P1 alone from the HID path.
        Dim byHid As New GetEmpf() With {.HID = "HAUS-1", .ExcludePNRs = "P3"}
        RunAll(byRkv, byHid)
        ' P2 is in the group but inactive.
        Assert.Equal("P1", byRkv.PNRs)
        ' Both look-ups must agree on one PNR, so a change that makes the group path and the HID
        ' path diverge on this data fails here.
        Assert.Equal("P1", byHid.PNRs)
    End Sub

    <Fact>
    Public Sub GetAusgetreteneZugewiesenePersonenListsWhatIsStillAssigned()
        ' Three setups of one job are compared: report covers two modules and excludes status 90,
        ' unset has no exclusion, and leftBy adds the leaving-date filter with a two-week horizon.
        Dim report As New GetAusgetreteneZugewiesenePersonen() With {.ModuleList = "Auftragsmanagement;SchluessselManagement", .AuftragStatusNumsToExclude = "90"}
        Dim unset As New GetAusgetreteneZugewiesenePersonen() With {.ModuleList = "Auftragsmanagement"}
        Dim leftBy As New GetAusgetreteneZugewiesenePersonen() With {.ModuleList = "Auftragsmanagement", .CheckAusdat = True, .AusdatWeeksInAdvance = 2}
        RunAll(report, unset, leftBy)
        ' OutCSVFile holds bytes, decoded with the platform default encoding; its rows are matched
        ' as PNR, module and item separated by semicolons.
        Dim csv = Text.Encoding.Default.GetString(report.OutCSVFile)
        Assert.Contains("P1;Auftragsmanagement;Auftrag A-100", csv)
        Assert.Contains("P4;Auftragsmanagement;Auftrag A-102", csv)
        ' With CheckAusdat only who leaves within two weeks from now: P1 (01/01/2024), not P4 (31/12/2099).
        Assert.Contains("P1;Auftragsmanagement;Auftrag A-100", Text.Encoding.Default.GetString(leftBy.OutCSVFile))
        Assert.DoesNotContain("P4", Text.Encoding.Default.GetString(leftBy.OutCSVFile))
        ' A-101 is missing from report but present in unset, whose only difference is the empty
        ' status exclusion.
        Assert.DoesNotContain("A-101", csv)
        Assert.Contains("A-101", Text.Encoding.Default.GetString(unset.OutCSVFile))  ' no status excluded
        ' The second module in ModuleList contributes its own rows to the same file.
        Assert.Contains("P1;SchluessselManagement;Schluessel S-17", csv)
    End Sub

    <Fact>
    Public Sub FireSafetyLookupsGivePersonsOfTheBuilding()
        Dim bs As New GetBSPersonen() With {.RkvId = "100200-01"}
        Dim beauftragter As New GetBrandschutzBeauftragter() With {.RkvIds = "100200-01"}
        Dim ganzeLiegenschaft As New GetBrandschutzBeauftragter() With {.RkvIds = "100400"}
        RunAll(bs, beauftragter, ganzeLiegenschaft)
        ' The five outputs are packed into an array in a fixed order, and Assert.Equal compares
        ' element by element, so the order of the properties matters.
        Assert.Equal({"P8", "P9", "P5", "P6", "P7"}, {bs.BSB, bs.BSBStv, bs.BSBGA, bs.BSW, bs.Pers})
        ' A full building id gives only that building's officer, in contrast to the property-wide
        ' case below.
        Assert.Equal("P8", beauftragter.PNRs)
        ' A property alone (six characters) gives the officers of all its buildings (01: P8, 02: P9).
        Assert.Equal("P8;P9", ganzeLiegenschaft.PNRs)
    End Sub

    <Fact>
    Public Sub ResponsibilityLookupsGivePnrsAndAddresses()
        ' Only the six-character prefix is given here, as with the ids that GetEmpf takes.
        Dim intern As New GetObjMgmtIntern() With {.RkvIds = "100200"}
        Dim verantwortlich As New GetObjektVerantwortlicher() With {.Kategorie = "CAFM", .RkvId = "100200"}
        Dim project As New GetOpenProjectInfo() With {.ID = "5"}
        Dim byUid As New GetPNRFromUID() With {.UID = "13"}
        Dim post As New GetPostAdresses() With {.Dienststellen = "D1;D2"}
        Dim info As New GetProjInfo() With {.ProjektNr = "PR-5"}
        RunAll(intern, verantwortlich, project, byUid, post, info)
        Assert.Equal("P3", intern.PNRs)
        ' Unlike GetObjMgmtIntern, this job's result ends with a separator, and the exact
        ' comparison depends on that trailing semicolon.
        Assert.Equal("P3;", verantwortlich.PNRs)
        Assert.Equal("P1", project.Bearbeiter)
        Assert.Equal("P3", byUid.PNR)
        ' The addresses come back joined by semicolons in the order of Dienststellen, D1 before
        ' D2.
        Assert.Equal("technik@example.org;bau@example.org", post.DienstEmails)
        Assert.Equal({"P3", "P1", "P3", "Amtshaus Nord", "Dachsanierung"}, {info.CAFMPNR, info.Bauprojektsleiter, info.RefLeiterPNR, info.LiegBez, info.ProjektBezeichnung})
    End Sub

    <Fact>
    Public Sub GetProcessDocBearbPNRReadsThePeopleOfTheEventDocument()
        Dim doc As New GetProcessDocBearbPNR()
        ' Run directly rather than through RunAll, because the callback sets the root's
        ' EventSenderId before execution, and the job finds its document through it.
        TestHost.Run(doc, Data, Sub(root) root.EventSenderId = "DOC-1")
        Assert.Equal({"P1", "P3", "P2", "P3"}, {doc.PNR, doc.ProjektleiterPNR, doc.AssignedPNR, doc.ObjectAssignedPNR})
    End Sub

    <Fact>
    Public Sub EventRecordJobsFillStatusReminderAndFlags()
        ' TestHost.Run returns the activity it was given, and results are read from TagData by
        ' key.
        Dim status = TestHost.Run(New GetRundgangStatus(), Data, Sub(root) root.EventSenderId = "6f1d2a8e-3c4b-4e5f-9a7b-1c2d3e4f5a6b")
        Assert.Equal("30", status.TagData("STATUSNUM"))
        Dim reminder = TestHost.Run(New GetEBBInfo(), Data, Sub(root)
                                                               root.EventId = "EV-42"
                                                               ' EventId and the assembly-qualified parameter type
                                                               ' are both set on the root before the job runs.
                                                               root.EventParamType = GetType(TORTERIO.BLL.EMExtEParam).AssemblyQualifiedName
                                                           End Sub)
        Assert.Equal("P1", reminder.TagData("PNR"))
        Assert.StartsWith("ERINNERUNG", reminder.TagData("Beschr"))
        ' ProjClosed needs no event on the root, so RunAll is enough.
        Dim closed As New ProjClosed() With {.ProjektNr = "PR-5"}
        RunAll(closed)
        ' The flags are compared as the lowercase strings "true" and "false", not as Booleans.
        Assert.Equal({"true", "false", "true"}, {closed.BaubeschreibungClosed, closed.BezugPlandatenClosed, closed.BestandsplandatenClosed})
    End Sub
End Class

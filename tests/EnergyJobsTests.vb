' Energy, building automation and device jobs, on tests/data/energy (jobs: plain rows,
' db/ade.xml the ADE store; bulk: typed mail attachments). The plotter job asks the stand-in SNMP
' agent (stubs/SnmpAgent), started here on a free loopback address.
Imports System.IO

Public Class EnergyJobsTests
    Private Const Jobs As String = "energy/jobs"

    ''' <summary>The parameters of each logged statement that contains part.</summary>
    Private Shared Function Params(part As String) As List(Of String)
        Return TestHost.Statements().Where(Function(s) s.Contains(part)).Select(Function(s) s.Substring(s.IndexOf(" | ") + 3)).ToList()
    End Function

    Private Shared Function Values() As List(Of String)
        Return Params("INSERT INTO ADE_VALUES")
    End Function

    ''' <summary>A copy of a data folder (the import renames its files).</summary>
    Private Shared Function CopyOf(folder As String) As String
        Dim target As String = Path.Combine(Path.GetTempPath(), "energy-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(target)
        For Each f As String In Directory.GetFiles(Path.Combine(TestHost.DataPath(Jobs), folder))
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        Return target
    End Function

    <Fact>
    Public Sub EnergiedatenimportMakesSourceNodeAndValuesOfACsvFile()
        TestHost.Run(New Energiedatenimport() With {.CSVFile = "energie/zaehler.csv"}, Jobs)
        ' ade.xml holds source 4 and node 9: the new ones follow them.
        Assert.Contains("@id=5, @uid=", Params("INSERT INTO ADE_SOURCES").Single())
        Assert.StartsWith("@id=10, @source=5, @name=zaehler,", Params("INSERT INTO ADE_NODES").Single())
        Assert.Equal({"@source=5, @node=10, @seq=1, @value=125, @ts=01/15/2024 00:15:00",
                      "@source=5, @node=10, @seq=2, @value=131, @ts=01/15/2024 00:30:00"}, Values())
    End Sub

    <Fact>
    Public Sub EnergiedatenimportReadsEachXmlRecordOfAFolderAndLogsABadOne()
        TestHost.Run(New Energiedatenimport() With {.ImportFolder = "energie/xml"}, Jobs)
        Assert.Contains("@name=AT0010000000000000001000000000002,", Params("INSERT INTO ADE_NODES").Single())
        Assert.Equal({"@seq=1, @value=48.25, @ts=01/01/2024 00:00:00", "@seq=2, @value=51.5, @ts=01/02/2024 00:00:00"},
                     Values().Select(Function(v) v.Substring(v.IndexOf("@seq"))))
        Assert.Contains(TestHost.Logged(), Function(e) e.Level = log4net.Core.Level.Error AndAlso e.RenderedMessage.Contains("broken.xml"))
    End Sub

    <Fact>
    Public Sub EnergiedatenimportBulkImportsAndFlagsEachMailAttachment()
        TestHost.Run(New EnergiedatenimportBulk(), "energy/bulk")
        Assert.Equal({"AT0010000000000000001000000000003_D", "EOC_Z-77"},
                     Params("INSERT INTO ADE_NODES").Select(Function(p) p.Split({", "}, StringSplitOptions.None)(2).Substring(6)))
        Assert.Equal({"@value=1250, @ts=01/15/2024 00:00:00", "@value=1310, @ts=01/16/2024 00:00:00", "@value=42, @ts=01/15/2024 00:15:00"},
                     Values().Select(Function(v) v.Substring(v.IndexOf("@value"))))
        ' A mail name shorter than 33 characters fails, is warned about and stays unflagged; attachment 4,
        ' flagged imported=1 already, is not read again.
        Assert.Equal({"@imported=1, @w_ID=1", "@imported=1, @w_ID=2"}, Params("UPDATE T_PM_EMAIL_ATTACHEMENT_GRAPH"))
        Assert.Contains(TestHost.Logged(), Function(e) e.Level = log4net.Core.Level.Warn AndAlso e.RenderedMessage.Contains("""kurz.csv"""))
    End Sub

    <Fact>
    Public Sub TogAdeImportMakesQuarterHourValuesPerColumnAndRenamesTheFile()
        Dim folder As String = CopyOf("tog")
        TestHost.Run(New TOG_ADE_Import() With {.ImportFolder = folder}, Jobs)
        Assert.Equal({"@name=Halle1:Zähler:Strom, @unit=, @descr=Halle1-Strom", "@name=Halle1:Zähler:Wasser, @unit=, @descr=Halle1-Wasser"},
                     Params("INSERT INTO ADE_NODES").Select(Function(p) p.Substring(p.IndexOf("@name"), p.IndexOf(", @vtype") - p.IndexOf("@name"))))
        ' An empty cell is stored as 0.
        Assert.Equal({"@node=10, @seq=1, @value=1200, @ts=01/15/2024 00:00:00", "@node=11, @seq=1, @value=30, @ts=01/15/2024 00:00:00",
                      "@node=10, @seq=2, @value=1210, @ts=01/15/2024 00:15:00", "@node=11, @seq=2, @value=31, @ts=01/15/2024 00:15:00",
                      "@node=10, @seq=3, @value=1225, @ts=01/15/2024 00:30:00", "@node=11, @seq=3, @value=0, @ts=01/15/2024 00:30:00"},
                     Values().Select(Function(v) v.Substring(v.IndexOf("@node"))))
        Assert.Equal({"TOG_Halle1_Imported.csv"}, Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub TogAdeImportFillsTheSpringHourAndDropsTheRepeatedAutumnOne()
        TestHost.Run(New TOG_ADE_Import() With {.ImportFolder = CopyOf("tog-dst")}, Jobs)
        Assert.Equal({"1=100 03/31/2024 01:45", "2=100 03/31/2024 02:00", "3=100 03/31/2024 02:15", "4=100 03/31/2024 02:30", "5=100 03/31/2024 02:45",
                      "6=200 10/27/2024 02:00", "7=202 10/27/2024 02:15"},
                     Values().Select(Function(v) Text.RegularExpressions.Regex.Replace(v, ".*@seq=(\d+), @value=(\d+), @ts=(\S+ \d\d:\d\d):00", "$1=$2 $3")))
    End Sub

    <Fact>
    Public Sub BSRundgangFromADEOpensATaskAtTheAlarmCountAndStoresTheLastSequences()
        ' Only the alarms after a point's stored sequence count: node 11 (none stored, count 2) opens its
        ' task at its first alarm, node 12 (40 stored, so not its alarm 40; count 1) at its second; each
        ' with its own HID, each counting on from the count written before. Node 13's alarm 90 lies
        ' below its stored 95, which stays. The second run finds nothing after the stored sequences.
        Dim twice As New BaseSequentialWorkflowActivity()
        twice.Activities.Add(New BSRundgangFromADE())
        twice.Activities.Add(New BSRundgangFromADE())
        TestHost.Run(twice, Jobs)
        Assert.Equal(2, TestHost.Statements("from Q_ADE_LogValues").Count)
        Assert.Equal({"BMZ-01", "BMZ-02"}, Params("INSERT INTO TORTERIO_DOX.MT_INSLIST").Select(Function(p) p.Split({"@ins_hid="}, StringSplitOptions.None)(1).Split(","c)(0)))
        Assert.Equal({"@sid=3, @nid=11", "@sid=3, @nid=12"}, Params("SET Count = 0"))
        Assert.Equal({"@sid=3, @nid=11", "@sid=3, @nid=12"}, Params("SET Count = Count + 1"))
        Assert.Equal({"@sid=3, @nid=11, @seq=43", "@sid=3, @nid=12, @seq=45"}, Params("INSERT INTO T_ADE_LogValues_LastSequence"))
        Assert.Empty(Params("@nid=13"))
        ' Below MTAlarmCount - 1 the counter only goes up.
        TestHost.Run(New BSRundgangFromADE() With {.MTAlarmCount = 5}, Jobs)
        Assert.Empty(Params("MT_INSLIST ("))
        Assert.Equal({"@sid=3, @nid=11", "@sid=3, @nid=11", "@sid=3, @nid=12", "@sid=3, @nid=12"}, Params("SET Count = Count + 1"))
    End Sub

    <Fact>
    Public Sub ReadPlotterInkStatusStoresTheEightInkLevelsItReadsOverSnmp()
        Const oid As String = "1.3.6.1.4.1.2699.1.2.1.2.1.1.3.1"
        Dim agent As SnmpAgent = Nothing
        For n As Integer = 1 To 200
            Try
                agent = SnmpAgent.Start("127.0.14." & n, oid, {400, 300, 200, 100, 0, 50, 25, 150})
                Exit For
            Catch ex As Net.Sockets.SocketException
            End Try
        Next
        Using agent
            Dim plotter As New ReadPlotterInkStatus()
            plotter.SetValue(ReadPlotterInkStatus.PlotterHIDProperty, "PL-01")
            plotter.SetValue(ReadPlotterInkStatus.IPAddressProperty, agent.Address)
            plotter.SetValue(ReadPlotterInkStatus.SNMPEndpointProperty, oid)
            TestHost.Run(plotter, Jobs)
            Assert.Equal(1, agent.Requests)
        End Using
        ' Source 7 is the one fm.xml holds for the plotter's GUID.
        Assert.Equal({"LC", "C", "LM", "M", "Y", "K", "WH", "MT"}.Select(Function(c) "@name=DOX_COLUMVALUE_PlotterInk_" & c & "_PL-01"),
                     Params("INSERT INTO ADE_NODES").Select(Function(p) p.Split({", "}, StringSplitOptions.None)(2)))
        Assert.Equal({400, 300, 200, 100, 0, 50, 25, 150}.Select(Function(v) "@source=7, @vtype=Real, @value=" & v),
                     Values().Select(Function(v) v.Replace("@node=" & v.Split(","c)(1).Split("="c)(1) & ", ", "").Split({", @info"}, StringSplitOptions.None)(0)))
        ' Cartridge 7 is counted in liters (unit 13), the others in ml (12).
        Assert.Equal({12, 12, 12, 12, 12, 12, 12, 13}.Select(Function(u) "@unit=" & u), Params("SET UNIT_ID").Select(Function(p) p.Split(","c)(0)))
        ' Without a PlotterHID the job logs that and faults, before it asks the plotter.
        Dim noHid As New ReadPlotterInkStatus()
        noHid.SetValue(ReadPlotterInkStatus.IPAddressProperty, "127.0.0.1")
        noHid.SetValue(ReadPlotterInkStatus.SNMPEndpointProperty, oid)
        Assert.Throws(Of InvalidOperationException)(Function() TestHost.Run(noHid, Jobs))
        Assert.Contains(TestHost.Logged(), Function(e) e.RenderedMessage.EndsWith("is not set"))
        Assert.Empty(Params("INSERT INTO ADE_NODES"))
    End Sub
End Class

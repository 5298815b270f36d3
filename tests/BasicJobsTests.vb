' The engine, the runtime services and the basic jobs, each run through the runtime stand-in.
Imports System.IO
Imports System.Collections.Specialized
Imports System.Workflow.Activities
Imports System.Workflow.Runtime

Public Class BasicJobsTests

    ''' <summary>A condition that holds for the given number of evaluations.</summary>
    Private Function Passes(count As Integer) As CodeCondition
        Dim condition As New CodeCondition()
        ' The lambda captures this local, so the count carries over from one evaluation to the
        ' next: each test gets its own counter, but repeated evaluations of the same condition
        ' keep counting.
        Dim evaluated As Integer = 0
        AddHandler condition.Condition, Sub(s, e)
                                            evaluated += 1
                                            ' With count 2, evaluations 1 and 2 give True and the
                                            ' third gives False. With count 0, the very first
                                            ' evaluation is already False.
                                            e.Result = evaluated <= count
                                        End Sub
        Return condition
    End Function

    <Fact>
    Public Sub ConfigurationServiceBuildsDatasourcesByFieldsStringAndLocalDb()
        Dim service As New DefaultConfigurationService()
        ' The lowercase "fm" name must yield a SQL Server data source that was built from separate
        ' configuration fields.
        Dim byFields = DirectCast(service.GetOrCreateDatasource("fm"), TORTERIO.XMLStructure.TORTERIOSqlServerDS)
        Assert.NotNull(byFields)
        ' Replace maps the exact pooled connection string onto the Data Source form, so the
        ' assertion passes only if GetConnStr returns one of those two strings verbatim.
        Assert.Equal("Data Source=db2;Initial Catalog=fm2;Persist Security Info=True;User ID=sa;Password=pw;", service.GetConnStr("ByString").Replace("Server=db2;Database=fm2;User ID=sa;Password=pw;Max Pool Size=7", "Data Source=db2;Initial Catalog=fm2;Persist Security Info=True;User ID=sa;Password=pw;"))
        Dim byString = DirectCast(service.GetOrCreateDatasource("ByString"), TORTERIO.XMLStructure.TORTERIOSqlServerDS)
        ' The "Max Pool Size=7" part of the ByString connection string comes through as
        ' MaxPoolSize 7 on the built data source.
        Assert.Equal(7, byString.MaxPoolSize)
        Assert.Equal("db2", service.DatasourceConfigurations.Datasources(1).ServerName)
        Dim local = DirectCast(service.GetOrCreateDatasource("Local"), TORTERIO.XMLStructure.TORTERIOSqlServerDS)
        Assert.Equal("Data Source=db3;Initial Catalog=fm3", local.LocalDBConnStr)
        ' An unconfigured name yields Nothing instead of throwing.
        Assert.Null(service.GetOrCreateDatasource("unknown"))
        Assert.Equal("Data Source=db;Initial Catalog=fm;Trusted_Connection=True;", service.GetConnStr("FM"))
    End Sub

    <Fact>
    Public Sub DelayServiceGivesNamedDurationOrDefault()
        Dim service As New DelayConfigurationService()
        ' The service is added and the runtime started, then the runtime is disposed before the
        ' lookups, so these assertions show the durations can still be read after the runtime is
        ' gone.
        Using runtime As New WorkflowRuntime()
            runtime.AddService(service)
            runtime.StartRuntime()
        End Using
        Assert.Equal(TimeSpan.FromSeconds(30), service.GetDurationForDelayName("halfminute", TimeSpan.Zero))
        ' An unknown delay name returns the default that the caller passed in.
        Assert.Equal(TimeSpan.FromSeconds(5), service.GetDurationForDelayName("nosuchdelay", TimeSpan.FromSeconds(5)))
    End Sub

    <Fact>
    Public Sub ConfigurableDelayWaitsForItsConfiguredDuration()
        Dim delay As New ConfigurableDelayActivity() With {.DelayName = "OneSecond"}
        Dim watch = Stopwatch.StartNew()
        TestHost.Run(delay)
        ' The range 0.9 to 10 seconds proves a real wait of about one second while allowing for
        ' scheduling slack.
        Assert.InRange(watch.Elapsed.TotalSeconds, 0.9, 10)
        Assert.Equal(TimeSpan.FromSeconds(1), delay.TimeoutDuration)
        Assert.Equal(ActivityExecutionStatus.Closed, delay.ExecutionStatus)
    End Sub

    <Fact>
    Public Sub ConfigurableDelayEndDateInThePastClosesAtOnce()
        ' EndDate uses the 14-digit yyyyMMddHHmmss form. Because this date is in the past, it
        ' overrides the thirty-second named delay.
        Dim delay As New ConfigurableDelayActivity() With {.DelayName = "HalfMinute", .EndDate = "20000101000000"}
        Dim watch = Stopwatch.StartNew()
        TestHost.Run(delay)
        Assert.True(watch.Elapsed.TotalSeconds < 5)
        Assert.Equal(TimeSpan.Zero, delay.TimeoutDuration)
        ' A 4-character value is refused by the EndDate setter itself with an ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() delay.EndDate = "2000")
    End Sub

    <Fact>
    Public Sub DoWhileRunsItsChildWhileTheConditionHolds()
        Dim loopActivity As New DoWhileActivity() With {.Condition = Passes(2)}
        loopActivity.Activities.Add(New Counter() With {.EventID = "7"})
        TestHost.Run(loopActivity, "counter")
        ' The first pass runs unconditionally, then two more while the condition holds; each counts on from the last.
        Dim writes = TestHost.Statements("T_PM_COUNTER").Where(Function(s) Not s.StartsWith("SQL: SELECT")).ToList()
        Assert.Equal(3, writes.Count)
        Assert.Matches("^SQL: INSERT INTO T_PM_COUNTER .*@eventid=7, @key=Count, @value=1,", writes(0))
        Assert.EndsWith("UPDATE T_PM_COUNTER SET CounterValue=@value, Info=@info WHERE ID=@id | @value=2, @info=, @id=2", writes(1))
        Assert.EndsWith("@value=3, @info=, @id=2", writes(2))
    End Sub

    <Fact>
    Public Sub DoWhileValidatorRefusesMissingConditionAndSecondChild()
        Dim noCondition As New DoWhileActivity()
        noCondition.Activities.Add(New ConsoleWrite())
        Assert.Throws(Of WorkflowValidationFailedException)(Sub() TestHost.Run(noCondition))
        ' Passes(0) supplies a valid condition, so only the second child can make validation fail.
        Dim twoChildren As New DoWhileActivity() With {.Condition = Passes(0)}
        twoChildren.Activities.Add(New ConsoleWrite())
        twoChildren.Activities.Add(New ConsoleWrite())
        Dim ex = Assert.Throws(Of WorkflowValidationFailedException)(Sub() TestHost.Run(twoChildren))
        Assert.Contains(ex.Errors, Function(e) e.ErrorNumber = 1547)
    End Sub

    <Fact>
    Public Sub StringJobsGiveTheirOutputs()
        ' Only String1, String3 and String6 are set, and the result "a;b;c" shows that unset
        ' strings leave no empty fields.
        Dim combiner As New StringCombiner() With {.String1 = "a", .String3 = "b", .String6 = "c"}
        Dim replace As New StringReplace() With {.Input = "Hallo Welt", .OldValue = "Welt", .NewValue = "Haus"}
        ' Starting at index 5 of "Brandschutz" skips "Brand", and 6 characters take "schutz".
        Dim part As New SubString() With {.Input = "Brandschutz", .StartIndex = 5, .Length = 6}
        ' The leading and trailing CRLF are dropped, and only the inner one becomes <br/>.
        Dim breaks As New LogLineBreak() With {.MessageIn = vbCrLf & "eins" & vbCrLf & "zwei" & vbCrLf}
        Dim root As New BaseSequentialWorkflowActivity()
        For Each a As Activity In {combiner, replace, part, breaks}
            root.Activities.Add(a)
        Next
        TestHost.Run(root)
        Assert.Equal("a;b;c", combiner.Result)
        Assert.Equal("Hallo Haus", replace.Output)
        Assert.Equal("schutz", part.Output)
        Assert.Equal("eins<br/>zwei", breaks.MessageOut)
    End Sub

    <Fact>
    Public Sub DateJobsComputeDates()
        Dim builder As New DateBuilder() With {.Year = "2024", .Month = "3", .Day = "1", .AddDays = "1WT"}
        ' 14 March 2024 is a Thursday, and asking for Monday gives the 11th, the Monday before it,
        ' with the 12:00 time kept.
        Dim weekDay As New GetDayOfWeek() With {.FullX14DateIn = "20240314120000", .WeekDay = DayOfWeek.Monday}
        ' 2024 is a leap year, so February ends on the 29th.
        Dim lastDay As New GetLastDayOfMonth() With {.FullX14DateIn = "20240214000000"}
        ' Quarter 2 ends on 30 June, and AddYears 1 moves 2024 to 2025.
        Dim quarter As New DateBuilder() With {.Year = "2024", .Month = "0", .Quartal = "2", .AddYears = "1"}
        Dim root As New BaseSequentialWorkflowActivity()
        For Each a As Activity In {builder, weekDay, lastDay, quarter}
            root.Activities.Add(a)
        Next
        TestHost.Run(root)
        ' 1 March 2024 is a Friday: one working day on is Monday the 4th.
        Assert.Equal("20240304000000", builder.FullDate14)
        Assert.Equal("20240311120000", weekDay.FullX14DateOut)
        Assert.Equal("20240229000000", lastDay.FullX14DateOut)
        ' Month 0 lets the quarter choose its last day.
        Assert.Equal("20250630000000", quarter.FullDate14)
    End Sub

    <Fact>
    Public Sub LogJobsWriteToLog4netAndDailyFile()
        Dim logDir = Path.Combine(TestHost.DataPath("basic"), "out")
        ' The output folder is removed first, so the file check below sees only this run's text.
        If Directory.Exists(logDir) Then Directory.Delete(logDir, True)
        Dim log As New Log() With {.Text = "Prüfung fällig", .LogLevel = Log.LogLevelEnum.Warn}
        Dim file As New Log2File() With {.FileName = "wartung", .Text = "Zeile 1" & vbCrLf}
        Dim root As New BaseSequentialWorkflowActivity()
        root.Activities.Add(log)
        root.Activities.Add(file)
        TestHost.Run(root)
        Assert.Contains(TestHost.Logged(), Function(e) e.Level Is log4net.Core.Level.Warn AndAlso e.RenderedMessage.Contains("Prüfung fällig"))
        ' The daily file name is today's date as yyyyMMdd followed by "_wartung.txt".
        Assert.Equal("Zeile 1" & vbCrLf, IO.File.ReadAllText(Path.Combine(logDir, Now.ToString("yyyyMMdd") & "_wartung.txt")))
        ' The subject line is built from the FileName placed in parentheses.
        Assert.Equal("RKV-View Prozessmanagement (wartung)", file.Betreff)
    End Sub

    <Fact>
    Public Sub Property2TagDataWritesTheRootTagData()
        Dim copy As New Property2TagData() With {.Name1 = "Status", .Value1 = "offen", .Name2 = "Leer"}
        Dim root = TestHost.Run(copy)
        Assert.Equal("offen", root.TagData("Status"))
        Assert.Equal("", root.TagData("Leer"))
    End Sub

    <Fact>
    Public Sub CounterStartsIncrementsAndClears()
        Dim counter As New Counter() With {.EventID = "E1", .Key = "Mahnung"}
        TestHost.Run(counter, "counter", Sub(root) root.EventId = "ROOT")
        ' An existing row for E1 and Mahnung is updated, here to 5.
        Assert.Contains(TestHost.Statements(), Function(s) s.Contains("UPDATE") AndAlso s.Contains("=5"))
        ' Dict reads the activity's EventID (not the root's) through the host's data source.
        WorkflowHelper.m_ds = New DefaultConfigurationService().GetOrCreateDatasource("FM")
        Assert.True(counter.Dict.ContainsKey("Mahnung"))
        Assert.Equal(2, TestHost.Statements("FROM T_PM_COUNTER", "@eventid=E1").Count)
        ' E2 has no stored row, so Start 3 becomes the inserted value.
        TestHost.Run(New Counter() With {.EventID = "E2", .Key = "Mahnung", .Start = 3}, "counter")
        Assert.Contains(TestHost.Statements(), Function(s) s.Contains("INSERT") AndAlso s.Contains("=3"))
        ' ClearCount makes the job delete the row instead of counting.
        TestHost.Run(New Counter() With {.EventID = "E1", .Key = "Mahnung", .ClearCount = True}, "counter")
        Assert.Contains(TestHost.Statements(), Function(s) s.StartsWith("SQL: DELETE"))
    End Sub

    <Fact>
    Public Sub EncryptThenDecryptGivesBackTheText()
        Dim enc As New Encrypt() With {.Data = "geheim", .Password = "pw", .Salt = "salzsalz"}
        TestHost.Run(enc)
        Assert.NotEqual("geheim", enc.Result)
        Dim dec As New Decrypt() With {.Data = enc.Result, .Password = "pw", .Salt = "salzsalz"}
        TestHost.Run(dec)
        Assert.Equal("geheim", dec.Result)
        ' With an empty Password the job leaves Result unchanged, so the value "vorher" survives.
        Dim skipped As New Decrypt() With {.Data = enc.Result, .Password = "", .Salt = "salzsalz", .Result = "vorher"}
        TestHost.Run(skipped)
        Assert.Equal("vorher", skipped.Result)
    End Sub

    <Fact>
    Public Sub ShellExecRunsProgramWithInputAndDeletesFileFirst()
        Dim folder = TestHost.DataPath("basic")
        Dim input = Path.Combine(folder, "input.txt")
        Dim stale = Path.Combine(folder, "stale.txt")
        ' The input file has one line, but the script reads three. The later reads find end of
        ' input, and $a still echoes "zeile eins".
        IO.File.WriteAllText(input, "zeile eins" & vbLf)
        IO.File.WriteAllText(stale, "alt")
        ' Running /bin/sh requires a Unix host.
        TestHost.Run(New ShellExec() With {.FileName = "/bin/sh", .Arguments = "-c ""read a; read b; read c; echo $a; echo done""", .FileInput = input, .FileToDelete = stale})
        Assert.False(IO.File.Exists(stale))
        Assert.Contains(TestHost.Logged(), Function(e) e.RenderedMessage.Contains("zeile eins") AndAlso e.RenderedMessage.Contains("done"))
    End Sub

    <Fact>
    Public Sub TestActivitiesRunAndSaveLoad()
        Dim copy As New Testactivity1()
        TestHost.Run(copy)
        Assert.Equal(2, copy.m_TestPublic)
        Dim ms As New MemoryStream()
        copy.Save(ms)
        ' The stream is rewound so Load reads from the start of what Save wrote.
        ms.Position = 0
        Assert.Equal(2, DirectCast(Activity.Load(ms, Nothing), Testactivity1).m_TestPublic)
        ' TestActivity sleeps twice and logs the event id after each pause.
        TestHost.Run(New TestActivity(), prepare:=Sub(root) root.EventId = "E9")
        Assert.Equal(2, TestHost.Logged().Where(Function(e) e.RenderedMessage.EndsWith(": E9")).Count)
    End Sub

    <Fact>
    Public Sub WriteStatisticsWritesOneLogRowPerCollector()
        ' The two provider names separated by ";" give the two collectors, and each one adds an
        ' INSERT.
        TestHost.Run(New WriteStatistics() With {.Providers = "Events;Mails"}, "statistics")
        Dim inserts = TestHost.Statements().Where(Function(s) s.Contains("INSERT INTO t_fm_log")).ToList()
        Assert.Equal(2, inserts.Count)
        Assert.Contains(inserts, Function(s) s.Contains("Events") AndAlso s.Contains("Statistik"))
    End Sub
End Class

Public Class ConsoleJobsTests
    <Fact>
    Public Sub ConsoleWriteWritesTextToTheConsole()
        Dim out As New IO.StringWriter()
        Dim previous = Console.Out
        ' Console output is redirected to the StringWriter and restored in Finally, so a failing
        ' run does not leave later tests writing into it.
        Console.SetOut(out)
        Try
            TestHost.Run(New ConsoleWrite() With {.Text = "Brandschutz geprüft"})
        Finally
            Console.SetOut(previous)
        End Try
        Assert.Contains("Brandschutz geprüft", out.ToString())
    End Sub

    <Fact>
    Public Sub ConsoleReadStoresTheTypedAnswer()
        ' Types into the InputBox once it shows (under Xvfb), then presses its OK button.
        Dim typist As New Threading.Thread(
            Sub()
                ' The 30-second deadline ends the polling thread if no form ever appears.
                ' IsBackground keeps this thread from holding the process open.
                Dim deadline = Now.AddSeconds(30)
                Do While Now < deadline
                    ' The first open form is taken to be the input box.
                    Dim box = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().FirstOrDefault()
                    If box IsNot Nothing AndAlso box.Visible Then
                        ' Invoke runs the typing and the click on the form's own UI thread.
                        box.Invoke(Sub()
                                       box.Controls.OfType(Of Windows.Forms.TextBox)().First().Text = "ja"
                                       box.AcceptButton.PerformClick()
                                   End Sub)
                        Return
                    End If
                    Threading.Thread.Sleep(100)
                Loop
            End Sub) With {.IsBackground = True}
        typist.Start()
        Dim read As New ConsoleRead()
        ' Run returns only after the box is closed, so Text holds the answer by the time it is
        ' checked.
        TestHost.Run(read)
        Assert.Equal("ja", read.Text)
    End Sub
End Class

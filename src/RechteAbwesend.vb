' Defines three workflow activities that look up a person by the PNR property in the FM data
' source and publish the results as bindable properties such as Orgbez, Ident, Meldung and Datum.
' RechteAbwesend builds a message from an absence, exit or retirement date. RechteChanged lists
' the person's rights and projects. RechteChangeDst describes a department change, taking the old
' and new values from the surrounding workflow's event parameters. The two composite classes start
' their first enabled child only when their message has text and a flag read from FMCommon is
' true. They subscribe to that child's Closed event before starting it and close themselves in
' OnEvent once it finishes.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.Runtime
Imports TORTERIO.BLL
Imports TORTERIO.Common
Imports TORTERIO.XMLStructure
Imports log4net
Imports PMRuntime.ClientInterface

''' <summary>
''' Composite activity that reports whether the person is absent, has left or is retired, and only
''' then hands control to its first enabled child.
''' </summary>
<Serializable()>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
<Designer(GetType(DefaultActivityDesigner))>
   Public Class RechteAbwesend
       Inherits CompositeActivity
       Implements IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs)

       ''' <summary>
       ''' Each DependencyProperty below backs the like-named CLR property through
       ''' GetValue/SetValue, which lets workflow bindings read the values after Execute has set
       ''' them.
       ''' </summary>
       Public Shared PNRProperty As DependencyProperty =
       DependencyProperty.Register("PNR",
                                   GetType(System.String),
                                   GetType(RechteAbwesend))

       ''' <summary>
       ''' Registered with a default of an empty string, so Meldung reads as "" until Execute
       ''' assigns it; the start check in Execute compares against String.Empty.
       ''' </summary>
       Public Shared MeldungProperty As DependencyProperty =
       DependencyProperty.Register("Meldung",
                                   GetType(System.String),
                                   GetType(RechteAbwesend),
                                   New PropertyMetadata(""))

       ''' <summary>
       ''' Execute writes the matched date here as yyyyMMdd followed by 000000, a 14-character text,
       ''' or an empty string when no date qualifies.
       ''' </summary>
       Public Shared DatumProperty As DependencyProperty =
       DependencyProperty.Register("Datum",
                                   GetType(System.String),
                                   GetType(RechteAbwesend))
       Public Shared OrgbezProperty As DependencyProperty =
       DependencyProperty.Register("Orgbez",
                                   GetType(System.String),
                                   GetType(RechteAbwesend))

       Public Shared IdentProperty As DependencyProperty =
       DependencyProperty.Register("Ident",
                                   GetType(System.String),
                                   GetType(RechteAbwesend))

       'Abwesenheit person in TORTERIO_USER vorhanden
       Public Shared PersonInixUserProperty As DependencyProperty =
		DependencyProperty.Register("PersonInixUser", GetType(Boolean), GetType(RechteAbwesend))

       <DebuggerNonUserCode()>
       Private Sub InitializeComponent()
           Me.Name = "AbfallEingabePruefen"
       End Sub

       Public Sub New()
           MyBase.New()
           InitializeComponent()
       End Sub

       Public Sub New(name As String)
           MyBase.New(name)
           InitializeComponent()
       End Sub

       ''' <summary>
       ''' PNR is the input that Execute reads to load the person row; unlike the output properties
       ''' it has no ReadOnly attribute, so the designer lets it be edited or bound.
       ''' </summary>
       Public Property PNR() As String
           Get
               Return CStr(MyBase.GetValue(RechteAbwesend.PNRProperty))
           End Get
           Set(value As String)
               MyBase.SetValue(RechteAbwesend.PNRProperty, value)
           End Set

       End Property
       ''' <summary>
       ''' ReadOnly(True) only makes the property read-only in the designer's property grid; Execute
       ''' still writes it through SetValue.
       ''' </summary>
       <[ReadOnly](True)>
       Public Property Meldung() As String
           Get
               Return CStr(MyBase.GetValue(RechteAbwesend.MeldungProperty))
           End Get
           Set(value As String)
               MyBase.SetValue(RechteAbwesend.MeldungProperty, value)
           End Set

       End Property
       <[ReadOnly](True)>
       Public Property Datum() As String
           Get
               Return CStr(MyBase.GetValue(DatumProperty))
           End Get
           Set(value As String)
               MyBase.SetValue(DatumProperty, value)
           End Set

       End Property

       <[ReadOnly](True)>
       Public Property Orgbez() As String
           Get
               Return CStr(MyBase.GetValue(OrgbezProperty))
           End Get
           Set(value As String)
               MyBase.SetValue(OrgbezProperty, value)
           End Set

       End Property

       <[ReadOnly](True)>
       Public Property Ident() As String
           Get
               Return CStr(MyBase.GetValue(IdentProperty))
           End Get
           Set(value As String)
               MyBase.SetValue(IdentProperty, value)
           End Set

       End Property

       ''' <summary>
       ''' Holds the result of FMCommon.PersonInixUser for the PNR; together with a non-empty
       ''' Meldung it decides whether Execute starts the child.
       ''' </summary>
       <[ReadOnly](True)>
       Public Property PersonInixUser() As Boolean
           Get
               Return CBool(GetValue(PersonInixUserProperty))
           End Get
           Set(ByVal value As Boolean)
               SetValue(PersonInixUserProperty, value)
           End Set
       End Property

       ''' <summary>
       ''' Considers only the first enabled child, the one Execute may have started. With no
       ''' children, or with no child context because the child was never started, there is nothing
       ''' to wait for, so the activity closes at once. A still executing child is asked to cancel,
       ''' and this activity stays Canceling until OnEvent sees the child close.
       ''' </summary>
       Protected Overrides Function Cancel(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
           If executionContext Is Nothing Then
               Throw New ArgumentNullException("executionContext")
           End If

           If Me.EnabledActivities.Count = 0 Then
               Return ActivityExecutionStatus.Closed
           End If

           Dim child As Activity = EnabledActivities(0)
           ' GetExecutionContext gives Nothing when Execute never created a child context, for
           ' example when Meldung stayed empty.
           Dim childExecutionContext As ActivityExecutionContext = executionContext.ExecutionContextManager.GetExecutionContext(child)
           If childExecutionContext Is Nothing Then
               Return ActivityExecutionStatus.Closed
           End If

           Select Case childExecutionContext.Activity.ExecutionStatus
               Case ActivityExecutionStatus.Executing
                   childExecutionContext.CancelActivity(childExecutionContext.Activity)
                   Return ActivityExecutionStatus.Canceling
               Case ActivityExecutionStatus.Canceling
                   Return ActivityExecutionStatus.Canceling
           End Select

           Return ActivityExecutionStatus.Canceling
       End Function
       ''' <summary>
       ''' Loads the person row, fills Orgbez and Ident, builds Meldung and Datum, then reads
       ''' PersonInixUser. All of these are set before the check at the end because that check
       ''' decides whether the child runs. Without a configuration service none of them is touched
       ''' here.
       ''' </summary>
       Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
           'Zuerst muss die Person identifiziert werden welche für den Auftrag zu verantworten ist 
           Dim confService As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

           If confService IsNot Nothing Then
               Dim ds As TORTERIODataSource = confService.GetOrCreateDatasource("FM")

               'Information zur Person laden
               Dim personrow As DataRow = FMCommon.GetPerson(ds, PNR)

               'Orgbez verwenden
               Orgbez = personrow("ORGBEZ").ToString.Trim
               ' GetPerson is expected to return a row; its columns are read with no check for
               ' Nothing.
               Ident = personrow("IDENT").ToString.Trim

               'Prüfen ob die Person abwesend ist
               Dim testdatum As DateTime = New DateTime
               ' Only the first date that is both non-empty and parsable is reported, tested in
               ' the order ABWVON, AUSDAT, PENSDT. A non-empty but unparsable ABWVON falls through
               ' to the AUSDAT test, and so on. testdatum is shared by all three tests, so after a
               ' match it holds the date that later feeds Datum.
               If personrow("ABWVON") <> String.Empty AndAlso
                   DateTime.TryParse(personrow("ABWVON"), testdatum) Then

                   ' The start date is shown as dd.MM.yyyy; " bis " and the end date are appended
                   ' only when ABWBIS is non-empty and parses, otherwise the message names just
                   ' the start.
                   Meldung = $"Abwesenheit von {testdatum.ToString("dd.MM.yyyy")}"

                   If personrow("ABWBIS") <> String.Empty Then

                       ' The end date goes into its own variable so testdatum keeps the start
                       ' date; Datum therefore records when the absence begins, not when it ends.
                       Dim testdatum2 As Date
                       If Date.TryParse(personrow("ABWBIS"), testdatum2) Then
                           Meldung += $" bis {testdatum2.ToString("dd.MM.yyyy")}"
                       End If
                   End If
               ElseIf personrow("AUSDAT") <> String.Empty AndAlso
                   DateTime.TryParse(personrow("AUSDAT"), testdatum) Then
                   Meldung = $"Austritt {testdatum.ToString("dd.MM.yyyy")}"
               ElseIf personrow("PENSDT") <> String.Empty AndAlso
                   DateTime.TryParse(personrow("PENSDT"), testdatum) Then
                   Meldung = $"Pensionierung {testdatum.ToString("dd.MM.yyyy")}"
               Else
                   ' No usable date: both outputs are set empty, which also keeps the child from
                   ' being started below.
                   Datum = ""
                   Meldung = ""
               End If

               ' Parsed as (Meldung = String.Empty) = False, so it is true when Meldung has text.
               ' Datum then becomes the matched day as yyyyMMdd with 000000 appended, so the time
               ' part is always midnight.
               If Meldung = String.Empty = False Then
                   Datum = testdatum.ToString("yyyyMMdd") & "000000"
               End If

               'vorbereiten ist die Abwesenheit in TORTERIO_USER vorhanden
               PersonInixUser = FMCommon.PersonInixUser(ds, PNR)
           End If

           ' The child runs only when there is at least one enabled child, PersonInixUser is true
           ' and a message was produced. Otherwise the activity closes immediately and its
           ' children are skipped.
           If EnabledActivities.Count > 0 AndAlso PersonInixUser AndAlso Meldung <> String.Empty Then
               ' The child runs in an execution context created here for it; OnEvent completes
               ' that context again after the child closes.
               Dim executionchild = executionContext.ExecutionContextManager.CreateExecutionContext(EnabledActivities(0))

               'Register for closing event of child activity
               executionchild.Activity.RegisterForStatusChange(Activity.ClosedEvent, Me)

               'Ausführung starten
               executionchild.ExecuteActivity(executionchild.Activity)

               ' Returning Executing keeps this activity open; it is closed later from OnEvent,
               ' not here.
               Return ActivityExecutionStatus.Executing
           End If

           Return ActivityExecutionStatus.Closed
       End Function


       ''' <summary>
       ''' Called by the runtime when the child started in Execute reaches Closed. The sender must
       ''' be an ActivityExecutionContext, because that context is needed to reach the context
       ''' manager and to close this activity. OnEvent unsubscribes, completes the child's context
       ''' and then closes this composite, which also ends a pending Cancel.
       ''' </summary>
       Public Sub OnEvent(sender As Object, e As ActivityExecutionStatusChangedEventArgs) Implements IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs).OnEvent

           If e Is Nothing Then
               Throw New ArgumentNullException("e")
           End If

           If sender Is Nothing Then
               Throw New ArgumentNullException("sender")
           End If

           Dim executionContext As ActivityExecutionContext =
			TryCast(sender, ActivityExecutionContext)
           If executionContext Is Nothing Then
               Throw New ArgumentException("Sender is not ActivityExecutionContext")
           End If
           e.Activity.UnregisterForStatusChange(Activity.ClosedEvent, Me)
           Dim contextManager As ActivityExecutionContextManager = executionContext.ExecutionContextManager
           contextManager.CompleteExecutionContext(contextManager.GetExecutionContext(e.Activity))

           If e.ExecutionStatus = ActivityExecutionStatus.Closed Then
               executionContext.CloseActivity()
           End If
       End Sub
   End Class

   ''' <summary>
   ''' Plain activity with no children. It fills Orgbez, Ident, Datum and a Meldung listing the
   ''' person's rights and projects joined with &lt;br/&gt;, and it always returns Closed from a
   ''' single Execute call.
   ''' </summary>
   <Serializable()>
Public Class RechteChanged
	Inherits Activity

	Public Shared PNRProperty As DependencyProperty =
		DependencyProperty.Register("PNR",
									GetType(System.String),
									GetType(RechteChanged))

	Public Shared MeldungProperty As DependencyProperty =
		DependencyProperty.Register("Meldung",
									GetType(System.String),
									GetType(RechteChanged),
									New PropertyMetadata(""))

	Public Shared DatumProperty As DependencyProperty =
		DependencyProperty.Register("Datum",
									GetType(System.String),
									GetType(RechteChanged))
	Public Shared OrgbezProperty As DependencyProperty =
		DependencyProperty.Register("Orgbez",
									GetType(System.String),
									GetType(RechteChanged))

	Public Shared IdentProperty As DependencyProperty =
		DependencyProperty.Register("Ident",
									GetType(System.String),
									GetType(RechteChanged))

	Public Property PNR() As String
		Get
			Return CStr(MyBase.GetValue(PNRProperty))
		End Get
		Set(value As String)
			MyBase.SetValue(PNRProperty, value)
		End Set

	End Property
	<[ReadOnly](True)>
	Public Property Meldung() As String
		Get
			Return CStr(MyBase.GetValue(MeldungProperty))
		End Get
		Set(value As String)
			MyBase.SetValue(MeldungProperty, value)
		End Set

	End Property
       <[ReadOnly](True)>
       Public Property Datum() As String
           Get
               Return CStr(MyBase.GetValue(DatumProperty))
           End Get
           Set(value As String)
               MyBase.SetValue(DatumProperty, value)
           End Set

       End Property

       <[ReadOnly](True)>
       Public Property Orgbez() As String
           Get
               Return CStr(MyBase.GetValue(OrgbezProperty))
           End Get
           Set(value As String)
               MyBase.SetValue(OrgbezProperty, value)
           End Set

       End Property

       <[ReadOnly](True)>
       Public Property Ident() As String
           Get
               Return CStr(MyBase.GetValue(IdentProperty))
           End Get
           Set(value As String)
               MyBase.SetValue(IdentProperty, value)
           End Set

       End Property
       ''' <summary>
       ''' Reads the person, rights and projects for PNR from the FM data source; without a
       ''' configuration service no property is changed.
       ''' </summary>
       Protected Overrides Function Execute(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
           'Zuerst muss die Person identifiziert werden welche für den Auftrag zu verantworten ist 
           Dim confService As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

           If confService IsNot Nothing Then
               Dim ds As TORTERIODataSource = confService.GetOrCreateDatasource("FM")

               'Information zur Person laden
               Dim personrow As DataRow = FMCommon.GetPerson(ds, PNR)

               'Orgbez verwenden
               Orgbez = personrow("ORGBEZ").ToString.Trim
               Ident = personrow("IDENT").ToString.Trim


               ' Unlike the composite classes, Datum here is the current date in dd.MM.yyyy form,
               ' not the yyyyMMdd000000 form.
               Datum = Now.ToString("dd.MM.yyyy")

               Dim dtb As DataTable = FMCommon.GetRightsByPNR(ds, PNR)
               If dtb.Rows.Count > 0 Then
                   For Each row As DataRow In dtb.Rows
                       ' Meldung is appended to rather than reset, so the list starts from
                       ' whatever it already holds, the registered default being an empty string.
                       Meldung &= row("Description") & "<br/>"

                   Next
                   ' Drops the trailing five-character "<br/>". Example: descriptions A and B give
                   ' "A<br/>B<br/>", which is trimmed to "A<br/>B". The Rows.Count check
                   ' guarantees there is a separator to remove.
                   Meldung = Meldung.Substring(0, Meldung.Length - 5)
               End If


               dtb = FMCommon.GetProjectsByPNR(ds, PNR)
               If dtb.Rows.Count > 0 Then
                   ' Two line breaks separate the project list from the rights; if no rights were
                   ' listed, Meldung starts with them. Each project line is prefixed with
                   ' "Liegenschaft ", and the last "<br/>" is trimmed as above.
                   Meldung &= "<br/><br/>"
                   For Each row As DataRow In dtb.Rows
                       Meldung &= "Liegenschaft " & row("Name") & "<br/>"

                   Next
                   Meldung = Meldung.Substring(0, Meldung.Length - 5)
               End If
           End If

           Return ActivityExecutionStatus.Closed
       End Function
   End Class


   ''' <summary>
   ''' Composite activity that reports a department change taken from the workflow's event
   ''' parameters. It starts its first enabled child only when FMCommon.GetDSTNRZKChanged returns
   ''' true for the PNR.
   ''' </summary>
   <Serializable()>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
<Designer(GetType(DefaultActivityDesigner))>
Public Class RechteChangeDst
	Inherits CompositeActivity
	Implements IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs)

	Public Shared PNRProperty As DependencyProperty =
		DependencyProperty.Register("PNR",
									GetType(System.String),
									GetType(RechteChangeDst))
	Public Shared MeldungProperty As DependencyProperty =
		DependencyProperty.Register("Meldung",
									GetType(System.String),
									GetType(RechteChangeDst),
									New PropertyMetadata(""))
	Public Shared DatumProperty As DependencyProperty =
		DependencyProperty.Register("Datum",
									GetType(System.String),
									GetType(RechteChangeDst))
	Public Shared OrgbezProperty As DependencyProperty =
		DependencyProperty.Register("Orgbez",
									GetType(System.String),
									GetType(RechteChangeDst))
	Public Shared IdentProperty As DependencyProperty =
		DependencyProperty.Register("Ident",
									GetType(System.String),
									GetType(RechteChangeDst))

	''' <summary>
	''' Set by Execute from FMCommon.GetDSTNRZKChanged; this flag gates the start of the child.
	''' </summary>
	Public Shared PersonDifDSTNRZKProperty As DependencyProperty =
		DependencyProperty.Register("PersonDifDSTNRZK", GetType(Boolean), GetType(RechteChangeDst))

	''' <summary>
	''' Filled from the Email column of the old department's row; left unchanged when that row is
	''' not found.
	''' </summary>
	Public Shared DienstEmailProperty As DependencyProperty =
		DependencyProperty.Register("DienstEmail",
									GetType(System.String),
									GetType(RechteChangeDst))


	<DebuggerNonUserCode()>
	Private Sub InitializeComponent()
		Me.Name = "AbfallEingabePruefen"
	End Sub

	Public Sub New()
		MyBase.New()
		InitializeComponent()
	End Sub

	Public Sub New(name As String)
		MyBase.New(name)
		InitializeComponent()
	End Sub

	Public Property PNR() As String
		Get
			Return CStr(MyBase.GetValue(RechteChangeDst.PNRProperty))
		End Get
		Set(value As String)
			MyBase.SetValue(RechteChangeDst.PNRProperty, value)
		End Set

	End Property
	<[ReadOnly](True)>
	Public Property Meldung() As String
		Get
			Return CStr(MyBase.GetValue(RechteChangeDst.MeldungProperty))
		End Get
		Set(value As String)
			MyBase.SetValue(RechteChangeDst.MeldungProperty, value)
		End Set

	End Property
	<[ReadOnly](True)>
	Public Property Datum() As String
		Get
			Return CStr(MyBase.GetValue(DatumProperty))
		End Get
		Set(value As String)
			MyBase.SetValue(DatumProperty, value)
		End Set

	End Property

	<[ReadOnly](True)>
	Public Property Orgbez() As String
		Get
			Return CStr(MyBase.GetValue(OrgbezProperty))
		End Get
		Set(value As String)
			MyBase.SetValue(OrgbezProperty, value)
		End Set

	End Property

	<[ReadOnly](True)>
	Public Property Ident() As String
		Get
			Return CStr(MyBase.GetValue(IdentProperty))
		End Get
		Set(value As String)
			MyBase.SetValue(IdentProperty, value)
		End Set

	End Property

	<[ReadOnly](True)>
	Public Property PersonDifDSTNRZK() As Boolean
		Get
			Return CBool(GetValue(PersonDifDSTNRZKProperty))
		End Get
		Set(ByVal value As Boolean)
			SetValue(PersonDifDSTNRZKProperty, value)
		End Set
	End Property

	<[ReadOnly](True)>
	Public Property DienstEmail() As String
		Get
			Return CStr(MyBase.GetValue(DienstEmailProperty))
		End Get
		Set(value As String)
			MyBase.SetValue(DienstEmailProperty, value)
		End Set

	End Property


	''' <summary>
	''' Same cancellation handling as RechteAbwesend.Cancel: only the first enabled child is
	''' considered, and a running child is cancelled before this activity can close.
	''' </summary>
	Protected Overrides Function Cancel(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
		If executionContext Is Nothing Then
			Throw New ArgumentNullException("executionContext")
		End If

		If Me.EnabledActivities.Count = 0 Then
			Return ActivityExecutionStatus.Closed
		End If

		Dim child As Activity = EnabledActivities(0)
		Dim childExecutionContext As ActivityExecutionContext =
                       executionContext.ExecutionContextManager.GetExecutionContext(child)

		If childExecutionContext Is Nothing Then
			Return ActivityExecutionStatus.Closed
		End If

		Select Case childExecutionContext.Activity.ExecutionStatus
			Case ActivityExecutionStatus.Executing
				childExecutionContext.CancelActivity(childExecutionContext.Activity)
				Return ActivityExecutionStatus.Canceling
			Case ActivityExecutionStatus.Canceling
				Return ActivityExecutionStatus.Canceling
		End Select

           Return ActivityExecutionStatus.Canceling
       End Function
	''' <summary>
	''' Builds the change message and the old department's name and mail, then reads the change flag
	''' that decides whether the child runs.
	''' </summary>
	Protected Overrides Function Execute(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
		'Zuerst muss die Person identifiziert werden welche für den Auftrag zu verantworten ist 
		Dim confService As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

		If confService IsNot Nothing Then
			Dim ds As TORTERIODataSource = confService.GetOrCreateDatasource("FM")

			'Information zur Person laden
			Dim personrow As DataRow = FMCommon.GetPerson(ds, PNR)

			' Placeholder text that stays as Orgbez unless the old department's row is found
			' below.
			Orgbez = "Keine Dienststelleninformation gefunden!"
			'wichtig für Rückwärtsfunktion, Ident bei kurzer Abwesenheit, z.B. Karenz = dann muss das Owner-Team wieder gefunden werden 
			Ident = personrow("IDENT").ToString.Trim

			'Alte Dienststelle der Personalnummer laden
			Dim wfl = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
			' The old department's short name comes from the "oldDST" event parameter of the
			' workflow that contains this activity, not from the person row. A Nothing result
			' keeps the placeholder and leaves DienstEmail untouched.
			Dim oldDstRow = FMCommon.GetDSTbyShortName(ds, wfl.EventParam("oldDST"))
			If oldDstRow IsNot Nothing Then
				Orgbez = oldDstRow("AbtNameLang")
				DienstEmail = oldDstRow("Email")
			End If

			' Meldung always has text here, since it begins with a fixed prefix even when both
			' parameters are empty.
			Meldung = "Abteilungswechsel von " & wfl.EventParam("oldDST") & " zu " & wfl.EventParam("newDST")

			Dim testdatum As Date = Now

			' Because of the fixed prefix this test is always true on this path, so Datum becomes
			' today's date as yyyyMMdd000000.
			If Meldung = String.Empty = False Then
				Datum = testdatum.ToString("yyyyMMdd") & "000000"
			End If
               ' Read last. Since Meldung is never empty here, this flag alone decides whether the
               ' child runs.
               PersonDifDSTNRZK = FMCommon.GetDSTNRZKChanged(ds, PNR)
           End If

		' Same start rule as RechteAbwesend.Execute, gated by PersonDifDSTNRZK instead of
		' PersonInixUser.
		If EnabledActivities.Count > 0 AndAlso PersonDifDSTNRZK AndAlso Meldung <> String.Empty Then
			Dim executionchild = executionContext.ExecutionContextManager.CreateExecutionContext(EnabledActivities(0))

			'Register for closing event of child activity
			executionchild.Activity.RegisterForStatusChange(Activity.ClosedEvent, Me)

			'Ausführung starten
			executionchild.ExecuteActivity(executionchild.Activity)

			Return ActivityExecutionStatus.Executing
		End If

		Return ActivityExecutionStatus.Closed
	End Function


	''' <summary>
	''' Works the same way as RechteAbwesend.OnEvent: it unsubscribes, completes the finished
	''' child's context and then closes this composite.
	''' </summary>
	Public Sub OnEvent(sender As Object, e As ActivityExecutionStatusChangedEventArgs) Implements IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs).OnEvent

		If e Is Nothing Then
			Throw New ArgumentNullException("e")
		End If

		If sender Is Nothing Then
			Throw New ArgumentNullException("sender")
		End If

		Dim executionContext As ActivityExecutionContext =
			TryCast(sender, ActivityExecutionContext)
		If executionContext Is Nothing Then
			Throw New ArgumentException("Sender is not ActivityExecutionContext")
		End If
		e.Activity.UnregisterForStatusChange(Activity.ClosedEvent, Me)
		Dim contextManager As ActivityExecutionContextManager = executionContext.ExecutionContextManager
		contextManager.CompleteExecutionContext(contextManager.GetExecutionContext(e.Activity))

		If e.ExecutionStatus = ActivityExecutionStatus.Closed Then
			executionContext.CloseActivity()
		End If
	End Sub

End Class

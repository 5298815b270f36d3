' Defines a workflow activity that looks up submission status, the responsible person's PNR, ident
' and e-mail, and the department data for a property from the "FM" data source, then runs its
' first enabled child only while the submission is still open. Execute fills the dependency
' properties, starts the child in its own execution context and subscribes to its Closed event;
' OnEvent then completes that context and closes this activity, and Cancel forwards cancellation
' to the same child context. The companion designer renders the activity as a single-child
' container with a loop arrow and caps it at one child, matching the one child that Execute runs.
Imports System.Workflow.ComponentModel
Imports System.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Reflection
Imports System.IO
Imports System.Drawing

<Serializable()> _
<Designer(GetType(DefaultActivityDesigner))> _
Public Class AbfallEingabePruefen
    Inherits CompositeActivity
    Implements IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs)

    ''' <summary>
    ''' Each property below is stored through a registered DependencyProperty rather than a field,
    ''' so its value lives in the activity's property store and can be bound by other activities in
    ''' the workflow.
    ''' </summary>
    Public Shared SubmissionClosedProperty As Workflow.ComponentModel.DependencyProperty =
        DependencyProperty.Register("SubmissionClosed", GetType(Boolean), GetType(AbfallEingabePruefen))
    ''' <summary>
    ''' ReadOnly(True) only locks the value in the designer's property grid; Execute still
    ''' overwrites it at run time with the looked-up status, and that status decides whether the
    ''' child runs.
    ''' </summary>
    <Description("Gibt zurück ob die Eingaben abgeschlossen sind.")>
    <Category("Abfallmanagement")>
    <DisplayName("Abgeschlossen")>
    <[ReadOnly](True)>
    <Browsable(True)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property SubmissionClosed As Boolean
        Get
            Return CType(GetValue(SubmissionClosedProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(SubmissionClosedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Kept as text, but the "Abfallmanagement" branch of Execute converts it with CInt, so it must
    ''' then hold an integer such as "2023"; non-numeric or empty text makes Execute throw.
    ''' </summary>
    Public Shared YearProperty As Workflow.ComponentModel.DependencyProperty =
        DependencyProperty.Register("Year", GetType(String), GetType(AbfallEingabePruefen))
    <Description("Eingabejahr")>
    <Category("Abfallmanagement")>
    <DisplayName("Eingabejahr")>
    <Browsable(True)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property Year As String
        Get
            Return CType(GetValue(YearProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(YearProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Read only on the non-"Abfallmanagement" branch of Execute, together with Year; without
    ''' Category or Browsable attributes it appears under the property grid's default category.
    ''' </summary>
    Public Shared QuartalProperty As Workflow.ComponentModel.DependencyProperty =
        DependencyProperty.Register("Quartal", GetType(String), GetType(AbfallEingabePruefen))
    <Description("Eingabequartal")>
    <DisplayName("Eingabequartal")>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property Quartal As String
        Get
            Return CType(GetValue(QuartalProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(QuartalProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Any value set in the designer is replaced by the workflow's EventSenderId when Execute runs.
    ''' </summary>
    Public Shared RkvIdProperty As Workflow.ComponentModel.DependencyProperty =
        DependencyProperty.Register("RkvId", GetType(String), GetType(AbfallEingabePruefen))
    <Description("RKV Id der Liegenschaft/Objekt")>
    <Category("Abfallmanagement")>
    <DisplayName("RKV Id")>
    <Browsable(True)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property RkvId As String
        Get
            Return CType(GetValue(RkvIdProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(RkvIdProperty, value)
        End Set
    End Property

    Public Shared BeaufIdentProperty As Workflow.ComponentModel.DependencyProperty =
        DependencyProperty.Register("BeaufIdent", GetType(String), GetType(AbfallEingabePruefen))
    <Description("Name des Beauftragten")>
    <Category("Abfallmanagement")>
    <DisplayName("Beauftragter Name")>
    <Browsable(True)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property BeaufIdent As String
        Get
            Return CType(GetValue(BeaufIdentProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(BeaufIdentProperty, value)
        End Set
    End Property

    Public Shared BeaufPNRProperty As Workflow.ComponentModel.DependencyProperty =
        DependencyProperty.Register("BeaufPNR", GetType(String), GetType(AbfallEingabePruefen))
    <Description("PNR des Beauftragten")>
    <Category("Abfallmanagement")>
    <DisplayName("Beauftragter PNR")>
    <Browsable(True)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property BeaufPNR As String
        Get
            Return CType(GetValue(BeaufPNRProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(BeaufPNRProperty, value)
        End Set
    End Property

    Public Shared BeaufEmailProperty As Workflow.ComponentModel.DependencyProperty =
        DependencyProperty.Register("BeaufEmail", GetType(String), GetType(AbfallEingabePruefen))
    <Description("E-Mail des Beauftragten")>
    <Category("Abfallmanagement")>
    <DisplayName("Beauftragter Email")>
    <Browsable(True)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property BeaufEmail As String
        Get
            Return CType(GetValue(BeaufEmailProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(BeaufEmailProperty, value)
        End Set
    End Property

    Public Shared DienststelleNameProperty As Workflow.ComponentModel.DependencyProperty =
        DependencyProperty.Register("DienststelleName", GetType(String), GetType(AbfallEingabePruefen))
    <Description("Name der Dienststelle")>
    <Category("Abfallmanagement")>
    <DisplayName("Dienststelle")>
    <Browsable(True)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property DienststelleName As String
        Get
            Return CType(GetValue(DienststelleNameProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(DienststelleNameProperty, value)
        End Set
    End Property

    Public Shared DienststelleLongNameProperty As Workflow.ComponentModel.DependencyProperty =
        DependencyProperty.Register("DienststelleLongName", GetType(String), GetType(AbfallEingabePruefen))
    <Description("Langer Name der Dienststelle")>
    <Category("Abfallmanagement")>
    <DisplayName("Dienststelle Lang")>
    <Browsable(True)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property DienststelleLongName As String
        Get
            Return CType(GetValue(DienststelleLongNameProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(DienststelleLongNameProperty, value)
        End Set
    End Property

    Public Shared DienststelleEmailProperty As Workflow.ComponentModel.DependencyProperty =
        DependencyProperty.Register("DienststelleEmail", GetType(String), GetType(AbfallEingabePruefen))
    <Description("E-Mail der Dienststelle")>
    <Category("Abfallmanagement")>
    <DisplayName("Dienststelle Email")>
    <Browsable(True)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property DienststelleEmail As String
        Get
            Return CType(GetValue(DienststelleEmailProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(DienststelleEmailProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The getter never reads this property's own key but derives its text from SubmissionClosed.
    ''' </summary>
    Public Shared SubmissionClosedStringProperty As Workflow.ComponentModel.DependencyProperty =
        DependencyProperty.Register("SubmissionClosedString", GetType(String), GetType(AbfallEingabePruefen))
    <Description("SubmissionClosedString")> _
    <Category("SubmissionClosedString Category")>
    <Browsable(True)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property SubmissionClosedString() As String
        Get
            ' Converts the Boolean to lowercase text, e.g. True gives "True" and then "true",
            ' which suits comparisons against lowercase literals.
            Return CType(GetValue(AbfallEingabePruefen.SubmissionClosedProperty), Boolean).ToString.ToLower
        End Get
        Set(ByVal value As String)
            SetValue(SubmissionClosedStringProperty, value)
        End Set
    End Property


    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal name As String)
        MyBase.New(name)
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Only the first enabled child can have been started by Execute, so cancellation looks only at
    ''' that child's execution context.
    ''' </summary>
    Protected Overrides Function Cancel(ByVal executionContext As ActivityExecutionContext) _
        As ActivityExecutionStatus

        If executionContext Is Nothing Then Throw New ArgumentNullException("executionContext")

        ' With no children nothing was scheduled, so the activity can close at once.
        If Me.EnabledActivities.Count = 0 Then Return ActivityExecutionStatus.Closed

        Dim activity As Activity = Me.EnabledActivities.Item(0)
        Dim context As ActivityExecutionContext = executionContext.ExecutionContextManager.GetExecutionContext(activity)

        ' the child activity was not scheduled
        If context Is Nothing Then Return ActivityExecutionStatus.Closed

        ' An executing child is asked to cancel; returning Canceling keeps this activity open
        ' until the child's Closed event reaches OnEvent, which completes the context and closes
        ' this activity.
        If context.Activity.ExecutionStatus = ActivityExecutionStatus.Executing Then
            context.CancelActivity(context.Activity)
        End If

        Return ActivityExecutionStatus.Canceling
    End Function 'Cancel

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) _
    As ActivityExecutionStatus
        ' Without the configuration service no lookup happens and the activity closes straight
        ' away, leaving every property at its previous value.
        Dim configurationServices As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If configurationServices IsNot Nothing Then
            Dim ds As XMLStructure.TORTERIODataSource = configurationServices.GetOrCreateDatasource("FM")
            ' The cast assumes the hosting workflow derives from BaseSequentialWorkflowActivity;
            ' any other root makes CType throw before a lookup is made.
            Dim WorkflowActivity As BaseSequentialWorkflowActivity = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), BaseSequentialWorkflowActivity)
            Me.RkvId = WorkflowActivity.EventSenderId
            ' The area of the hosting workflow selects the source of the status and the PNR: the
            ' Abfall layer takes the year as an integer, while the common layer takes year and
            ' quarter as text.
            If WorkflowActivity.Bereich = "Abfallmanagement" Then
                Me.SubmissionClosed = TORTERIO.BLL.FMAbfallLayer.SubmissionClosed(ds, Me.RkvId, CInt(Me.Year))
                Me.BeaufPNR = TORTERIO.BLL.FMAbfallLayer.GetBeauftragterFromRKVId(ds, Me.RkvId)
            Else
                Me.SubmissionClosed = TORTERIO.BLL.FMCommon.InventSubClosed(ds, Me.RkvId, Me.Year, Me.Quartal)
                Me.BeaufPNR = CStr(TORTERIO.BLL.FMCommon.GetLIGInvBeauftragter(ds, Me.RkvId, Me.Year, Me.Quartal))
            End If
            ' The PNR found above is the key for every following lookup: it yields the ident, the
            ' e-mail and the department id, and the department id in turn yields the three
            ' department fields.
            Me.BeaufIdent = TORTERIO.BLL.FMCommon.GetIdentFromPNR(ds, Me.BeaufPNR)
            Me.BeaufEmail = TORTERIO.BLL.FMCommon.GetEmailFromPNR(ds, Me.BeaufPNR, False, "")
            Dim AbtId As String = TORTERIO.BLL.FMCommon.GetAbtIdFromPNR(ds, Me.BeaufPNR)
            Me.DienststelleName = CStr(TORTERIO.BLL.FMCommon.GetDienststelleNameFromAbtId(ds, AbtId))
            Me.DienststelleLongName = CStr(TORTERIO.BLL.FMCommon.GetDienststelleLongNameFromAbtId(ds, AbtId))
            Me.DienststelleEmail = CStr(TORTERIO.BLL.FMCommon.GetDienststelleEmailFromAbtId(ds, AbtId))
            ' The child runs only when the submission is still open; a closed submission, or an
            ' activity with no children, falls through and returns Closed without running
            ' anything.
            If EnabledActivities.Count > 0 AndAlso Me.SubmissionClosed = False Then
                ' A separate execution context is created for the child, which is why OnEvent must
                ' later complete it with the context manager.
                Dim context As ActivityExecutionContext = executionContext.ExecutionContextManager.CreateExecutionContext(EnabledActivities(0))
                ' Subscribing before ExecuteActivity ensures the Closed notification cannot be
                ' missed; returning Executing then keeps this activity open until OnEvent closes
                ' it.
                context.Activity.RegisterForStatusChange(Activity.ClosedEvent, Me)
                context.ExecuteActivity(context.Activity)
                Return ActivityExecutionStatus.Executing
            End If
        End If
        Return ActivityExecutionStatus.Closed
    End Function


    ''' <summary>
    ''' Receives the Closed event of the child started in Execute, where sender is the execution
    ''' context of this activity.
    ''' </summary>
    Public Sub OnEvent(ByVal sender As Object, ByVal e As ActivityExecutionStatusChangedEventArgs) Implements IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs).OnEvent

        If e Is Nothing Then Throw New ArgumentNullException("e")
        If sender Is Nothing Then Throw New ArgumentNullException("sender")

        Dim context As ActivityExecutionContext = TryCast(sender, ActivityExecutionContext)
        If context Is Nothing Then Throw New ArgumentException("Sender is not ActivityExecutionContext")

        ' Unsubscribing first stops a later run in a new context from delivering a second
        ' notification to this listener.
        e.Activity.UnregisterForStatusChange(Activity.ClosedEvent, Me)
        Dim contextManager As ActivityExecutionContextManager = context.ExecutionContextManager

        Dim activityContext As ActivityExecutionContext = contextManager.GetExecutionContext(e.Activity)
        ' The child's context must be completed before this activity closes, because a parent
        ' cannot close while child contexts are still open.
        contextManager.CompleteExecutionContext(activityContext)

        ' Only a Closed status closes this activity; the subscription is for the Closed event, so
        ' this holds both after a normal run and after Cancel.
        If e.ExecutionStatus = ActivityExecutionStatus.Closed Then
            context.CloseActivity()
        End If
    End Sub
End Class

<System.Workflow.ComponentModel.Design.ActivityDesignerTheme(GetType(DoWhileActivityDesignerTheme))> _
Public Class DefaultActivityDesigner
    Inherits SequentialActivityDesigner

    ''' <summary>
    ''' Created lazily by GetLoopImage and owned by this designer, which releases it in Dispose.
    ''' </summary>
    Private cachedLoopImage As Image

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Me.cachedLoopImage IsNot Nothing Then
            Me.cachedLoopImage.Dispose()
            Me.cachedLoopImage = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' On the designer's own view, a container that already holds one activity refuses any drop, so
    ''' at most one child can be added there; Execute runs only the first child anyway.
    ''' </summary>
    Public Overrides Function CanInsertActivities(ByVal insertLocation As System.Workflow.ComponentModel.Design.HitTestInfo, ByVal activitiesToInsert As System.Collections.ObjectModel.ReadOnlyCollection(Of System.Workflow.ComponentModel.Activity)) As Boolean
        If Me Is Me.ActiveView.AssociatedDesigner Then
            If Me.ContainedDesigners.Count > 0 Then
                Return False
            End If
        End If
        Return MyBase.CanInsertActivities(insertLocation, activitiesToInsert)
    End Function

    ''' <summary>
    ''' Shortens the final connector so that it ends above the loop image drawn at the bottom in
    ''' OnPaint.
    ''' </summary>
    Protected Overrides Function GetConnectors() As Rectangle()

        Dim connectors As Rectangle() = MyBase.GetConnectors()
        Dim compositeTheme As CompositeDesignerTheme = TryCast(Me.DesignerTheme, CompositeDesignerTheme)

        If Me.Expanded AndAlso connectors.GetLength(0) > 0 Then

            ' Assumption is that last connector is from the last activity to the loop. 
            Dim loopImage As Image = Me.GetLoopImage()
            If Not (compositeTheme Is Nothing) Then
                ' The cut is a third of connector height plus image height, e.g. a connector
                ' height of 20 and an image height of 16 give CInt(36 / 3) = 12 pixels.
                connectors(connectors.GetLength(0) - 1).Height -= CInt((compositeTheme.ConnectorSize.Height + loopImage.Height) / 3)
            Else
                connectors(connectors.GetLength(0) - 1).Height -= CInt(loopImage.Height / 3)
            End If
        End If
        Return connectors
    End Function
    Protected Overrides Sub Initialize(ByVal activity As Activity)
        MyBase.Initialize(activity)
        Me.HelpText = "Drop Activity Here"
    End Sub
    ''' <summary>
    ''' Widens the expanded layout by two connector widths and heightens it by one connector height,
    ''' leaving room for the loop line that OnPaint draws along the bottom and right edges.
    ''' </summary>
    Protected Overrides Function OnLayoutSize(ByVal e As ActivityDesignerLayoutEventArgs) As System.Drawing.Size
        Dim size = MyBase.OnLayoutSize(e)

        Dim compositeTheme As CompositeDesignerTheme = TryCast(e.DesignerTheme, CompositeDesignerTheme)
        If Not (compositeTheme Is Nothing) Then
            If Me.Expanded Then
                size.Width += (2 * compositeTheme.ConnectorSize.Width)
                size.Height += compositeTheme.ConnectorSize.Height
            End If
        End If
        Return (size)
    End Function


    Protected Overrides Sub OnPaint(ByVal e As ActivityDesignerPaintEventArgs)
        MyBase.OnPaint(e)
        If (Me.Expanded) Then
            'Draw loop image
            Dim compositeTheme As CompositeDesignerTheme = TryCast(e.DesignerTheme, CompositeDesignerTheme)
            If Not (compositeTheme Is Nothing) Then

                Dim bounds As Rectangle = Me.Bounds
                Dim textBounds As Rectangle = Me.TextRectangle
                Dim imageBounds As Rectangle = Me.ImageRectangle

                Dim loopFrom As System.Drawing.Point = Point.Empty

                ' The arrow ends beside the header image if there is one, else beside the header
                ' text, else half a margin below the top edge, offset right of centre.
                If Not (imageBounds.IsEmpty) Then
                    loopFrom = New Point(CInt(imageBounds.Right + e.AmbientTheme.Margin.Width / 2), CInt(imageBounds.Top + imageBounds.Height / 2))
                ElseIf Not (textBounds.IsEmpty) Then
                    loopFrom = New Point(CInt(textBounds.Right + e.AmbientTheme.Margin.Width / 2), CInt(textBounds.Top + textBounds.Height / 2))
                Else
                    loopFrom = New Point(CInt(bounds.Left + (bounds.Width / 2) + (e.AmbientTheme.Margin.Width / 2)), CInt(bounds.Top + (e.AmbientTheme.Margin.Height / 2)))
                End If

                Dim loopImage As Image = Me.GetLoopImage()
                ' The four points run from the right side of the loop image at the bottom, right
                ' to a third of a connector width inside the right edge, up to the header height,
                ' then left to the target point, where the arrow head is drawn.
                Dim loopLine As Point() = New Point(3) {}
                loopLine(0).X = CInt(bounds.Left + (bounds.Width / 2) + (loopImage.Width / 2))
                loopLine(0).Y = CInt(bounds.Bottom - (compositeTheme.ConnectorSize.Height / 3))
                loopLine(1).X = CInt(bounds.Right - (compositeTheme.ConnectorSize.Width / 3))
                loopLine(1).Y = CInt(bounds.Bottom - (compositeTheme.ConnectorSize.Height / 3))
                loopLine(2).X = CInt(bounds.Right - (compositeTheme.ConnectorSize.Width / 3))
                loopLine(2).Y = loopFrom.Y
                loopLine(3).X = loopFrom.X
                loopLine(3).Y = loopFrom.Y
                ' Draw lines to loop
                Me.DrawConnectors(e.Graphics, compositeTheme.ForegroundPen, loopLine, LineAnchor.None, LineAnchor.ArrowAnchor)

                ' Centres the image horizontally and vertically on the bottom line of the loop,
                ' e.g. a 16 pixel image at bounds.Left 0 and width 200 sits at X = 100 - 8 = 92.
                Dim imageLocation As New Point(CInt(bounds.Left + (bounds.Width / 2) - (loopImage.Width / 2)), CInt(bounds.Bottom - (compositeTheme.ConnectorSize.Height / 3) - (loopImage.Height / 2)))
                ' The destination size is fixed at 16 by 16 whatever the size of the loaded image,
                ' while the positions above use the image's real size.
                ActivityDesignerPaint.DrawImage(e.Graphics, loopImage, New Rectangle(imageLocation, New Size(16, 16)), DesignerContentAlignment.Center)
            End If
        End If
    End Sub

    Private Function GetLoopImage() As Image

        If Me.cachedLoopImage IsNot Nothing Then Return Me.cachedLoopImage

        Try
            ' The resource is copied into a new Bitmap so that both the stream and the decoded
            ' image can be disposed, since GDI+ needs the source stream of an image that was
            ' created from a stream.
            Using loopImageStream As Stream = Me.GetType().Assembly.GetManifestResourceStream("Resources.DoWhile.png")
                Using streamImage As Image = Image.FromStream(loopImageStream)
                    Me.cachedLoopImage = New Bitmap(streamImage)
                End Using
            End Using
            Return Me.cachedLoopImage
        Catch ex As Exception
        End Try

        ' The blank 16 by 16 fallback is also cached, so callers never get Nothing and the load is
        ' attempted only once.
        Me.cachedLoopImage = New Bitmap(16, 16)
        Return Me.cachedLoopImage
    End Function

End Class

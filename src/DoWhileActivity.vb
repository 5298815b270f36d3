' Provides a Windows Workflow Foundation loop activity that runs its first enabled child once and
' then repeats it while Condition holds, together with the designer that draws it. Each pass runs
' in a new child execution context. TryNextIteration creates and starts that context, and OnEvent
' hears the child close, completes the context and asks TryNextIteration for another pass with the
' condition checked. Cancel stops the running pass, and the following OnEvent ends the loop
' because TryNextIteration starts nothing while canceling or faulting. The designer keeps one
' child in its own view and reserves room for the drawn return arrow.
#Region " Directives "

Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Serialization
Imports System.Reflection

#End Region

#Region " Designer "

<ActivityDesignerTheme(GetType(DoWhileActivityDesignerTheme))>
Public Class DoWhileActivityDesigner
    Inherits SequentialActivityDesigner

    ''' <summary>
    ''' GetLoopImage loads this once and it is disposed with the designer; both connector layout and
    ''' painting read it.
    ''' </summary>
    Private cachedLoopImage As Image

#Region " Constructors "

    Public Sub New()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso cachedLoopImage IsNot Nothing Then
            cachedLoopImage.Dispose()
            cachedLoopImage = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region " Methods "

    Public Overrides Function CanInsertActivities(ByVal insertLocation As HitTestInfo, ByVal activitiesToInsert As ReadOnlyCollection(Of Activity)) As Boolean
        ' Drops are refused while this designer is the one shown in the active view and already
        ' holds a child, which keeps a single body in line with the activity running only
        ' EnabledActivities(0).
        If Me Is ActiveView.AssociatedDesigner AndAlso ContainedDesigners.Count > 0 Then
            Return False
        Else
            Return MyBase.CanInsertActivities(insertLocation, activitiesToInsert)
        End If
    End Function

    Protected Overrides Function GetConnectors() As Rectangle()
        ' Get the base connectors
        Dim connectors As Rectangle() = MyBase.GetConnectors()

        Dim theme As CompositeDesignerTheme = TryCast(DesignerTheme, CompositeDesignerTheme)

        ' Make sure we are expanded and have connectors
        If Expanded AndAlso connectors.GetLength(0) > 0 Then

            ' Connector size
            Dim imageHeight As Integer = GetLoopImage().Height

            ' Make room at the bottom for our two extra conenctors
            If theme IsNot Nothing Then
                ' The last connector loses a third of connector height plus image height, leaving
                ' space for the loop line and image that OnPaint draws near the bottom. With a
                ' 20-pixel connector height and a 16-pixel image it loses 12 pixels; without a
                ' composite theme, 16 / 3 rounds to 5.
                connectors(connectors.GetLength(0) - 1).Height -= (theme.ConnectorSize.Height + imageHeight) / 3

            Else
                connectors(connectors.GetLength(0) - 1).Height -= imageHeight / 3
            End If
        End If

        Return connectors
    End Function

    Protected Overrides Sub Initialize(ByVal activity As Activity)
        MyBase.Initialize(activity)

        HelpText = "Drop Activity Here"
    End Sub

    Protected Overrides Function OnLayoutSize(ByVal e As ActivityDesignerLayoutEventArgs) As Size
        Dim layoutSize As Size = MyBase.OnLayoutSize(e)

        Dim theme As CompositeDesignerTheme = TryCast(e.DesignerTheme, CompositeDesignerTheme)

        If theme IsNot Nothing AndAlso Expanded Then
            ' Two connector widths are added across for the return line on the right, and one
            ' connector height below for the bottom leg.
            layoutSize.Width += 2 * theme.ConnectorSize.Width
            layoutSize.Height += theme.ConnectorSize.Height

        End If
        Return layoutSize
    End Function

    Protected Overrides Sub OnPaint(ByVal e As ActivityDesignerPaintEventArgs)
        MyBase.OnPaint(e)

        If Expanded Then
            Dim theme As CompositeDesignerTheme = TryCast(e.DesignerTheme, CompositeDesignerTheme)

            If theme IsNot Nothing Then
                Dim rect As Rectangle = Bounds
                Dim smartTagRectangle As Rectangle = TextRectangle
                Dim loopIconRectangle As Rectangle = ImageRectangle

                ' Calculate the connection start point
                Dim startConnectorPoint As Point = Point.Empty

                ' The arrow ends just right of the loop icon, or else of the text, or else near
                ' the top centre. The height of that point sets where the return leg turns.
                If Not loopIconRectangle.IsEmpty Then
                    startConnectorPoint = New Point(CInt(loopIconRectangle.Right + e.AmbientTheme.Margin.Width / 2), CInt(loopIconRectangle.Top + loopIconRectangle.Height / 2))
                ElseIf Not smartTagRectangle.IsEmpty Then
                    startConnectorPoint = New Point(CInt(smartTagRectangle.Right + e.AmbientTheme.Margin.Width / 2), CInt(smartTagRectangle.Top + smartTagRectangle.Height / 2))
                Else
                    startConnectorPoint = New Point(CInt(rect.Left + rect.Width / 2 + e.AmbientTheme.Margin.Width / 2), CInt(rect.Top + e.AmbientTheme.Margin.Height / 2))
                End If

                Dim loopImage As Image = GetLoopImage()
                ' Draw shape
                Dim points As Point() = New Point(3) {}
                ' The four points trace the return path: from beside the image on the bottom line,
                ' right to the inner edge, up to the start point's height, then left to the
                ' arrowhead.
                points(0).X = CInt(rect.Left + rect.Width / 2 + loopImage.Width / 2)

                points(0).Y = CInt(rect.Bottom - theme.ConnectorSize.Height / 3)

                points(1).X = CInt(rect.Right - theme.ConnectorSize.Width / 3)

                points(1).Y = CInt(rect.Bottom - theme.ConnectorSize.Height / 3)

                points(2).X = CInt(rect.Right - theme.ConnectorSize.Width / 3)
                points(2).Y = startConnectorPoint.Y
                points(3).X = startConnectorPoint.X

                points(3).Y = startConnectorPoint.Y

                DrawConnectors(e.Graphics, theme.ForegroundPen, points, LineAnchor.None, LineAnchor.ArrowAnchor)

                ' Draw image
                Dim imageLocation As Point = New Point(CInt(rect.Left + rect.Width / 2 - loopImage.Width / 2), CInt(rect.Bottom - theme.ConnectorSize.Height / 3 - loopImage.Height / 2))

                ' The image is centred on the bottom line and drawn into a fixed 16x16 box
                ' whatever its actual size.
                ActivityDesignerPaint.DrawImage(e.Graphics, loopImage, New Rectangle(imageLocation, New Size(16, 16)), DesignerContentAlignment.Center)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The image is read once and kept. If the resource "Resources.DoWhile.png" is absent or
    ''' unreadable, a blank 16x16 bitmap keeps the layout sizes valid.
    ''' </summary>
    Private Function GetLoopImage() As Image
        If cachedLoopImage IsNot Nothing Then Return cachedLoopImage
        Try
            Using loopImageStream As IO.Stream = Me.GetType().Assembly.GetManifestResourceStream("Resources.DoWhile.png")
                Using streamImage As Image = Image.FromStream(loopImageStream)
                    ' Copying into a new Bitmap detaches the image from the stream, which GDI+
                    ' otherwise needs to keep open, so both Using blocks may close theirs.
                    cachedLoopImage = New Bitmap(streamImage)
                End Using
            End Using
            Return cachedLoopImage
        Catch

        End Try

        cachedLoopImage = New Bitmap(16, 16)
        Return cachedLoopImage
    End Function

#End Region

End Class

#End Region

#Region " Activity "

<System.Drawing.ToolboxBitmap(GetType(DoWhileActivity), "Resources.Sequence.png"),
   Designer(GetType(DoWhileActivityDesigner)), ActivityValidator(GetType(DoWhileActivityValidator))>
Public Class DoWhileActivity
    Inherits CompositeActivity
    Implements IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs)

#Region " Constructors "

    ''' <summary>
    ''' Default Constructor
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal name As String)
        MyBase.New(name)


        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Sub InitializeComponent()
        Me.Name = "DoWhileActivity"
    End Sub

#End Region

#Region " Dependency Properties "

    ''' <summary>
    ''' Registered as metadata, so the condition belongs to the workflow definition, and marked
    ''' required so validation reports a loop without one.
    ''' </summary>
    Public Shared ConditionProperty As DependencyProperty = DependencyProperty.Register("Condition", GetType(ActivityCondition), GetType(DoWhileActivity), New  _
     PropertyMetadata(DependencyPropertyOptions.Metadata, New Attribute() {New ValidationOptionAttribute(ValidationOption.Required)}))

#End Region

#Region " Properties "

    <BrowsableAttribute(False),
       DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property DynamicActivity() As Activity
        Get
            ' Returns the copy of the first enabled child that runs in the current pass's context,
            ' or Nothing when there is no child or no pass is under way.
            If EnabledActivities.Count > 0 Then
                Dim dynamicActivities As Activity() = GetDynamicActivities(EnabledActivities(0))
                If dynamicActivities.Length <> 0 Then
                    Return dynamicActivities(0)
                End If
            End If

            Return Nothing
        End Get
    End Property

    <CategoryAttribute("Conditions"),
       BrowsableAttribute(True),
       DescriptionAttribute("Please specify the When condition which causes the content activity of the while activity to execute."),
       DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property Condition() As ActivityCondition
        Get
            Return CType(GetValue(ConditionProperty), ActivityCondition)
        End Get
        Set(ByVal value As ActivityCondition)
            SetValue(ConditionProperty, value)
        End Set
    End Property

#End Region

#Region " Methods "

    Public Sub OnEvent(ByVal sender As Object, ByVal e As ActivityExecutionStatusChangedEventArgs) Implements IActivityEventListener(Of System.Workflow.ComponentModel.ActivityExecutionStatusChangedEventArgs).OnEvent
        If e Is Nothing Then
            Throw New ArgumentNullException("e")
        End If
        If sender Is Nothing Then
            Throw New ArgumentNullException("sender")
        End If

        Dim executionContext As ActivityExecutionContext = TryCast(sender, ActivityExecutionContext)
        If executionContext Is Nothing Then
            Throw New ArgumentException("Sender is not ActivityExecutionContext")
        End If

        ' Runs when a pass's child closes. The subscription is dropped and that pass's context
        ' completed before another pass creates a new context for the same child.
        e.Activity.UnregisterForStatusChange(Activity.ClosedEvent, Me)

        Dim contextManager As ActivityExecutionContextManager = executionContext.ExecutionContextManager
        contextManager.CompleteExecutionContext(contextManager.GetExecutionContext(e.Activity))

        ' The condition is checked here, after a pass, which gives the do-while order. A False
        ' result, from the condition or from canceling or faulting, closes the loop.
        If Not TryNextIteration(executionContext, True) Then
            executionContext.CloseActivity()
        End If
    End Sub

    Protected Overrides Function Cancel(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        If executionContext Is Nothing Then
            Throw New ArgumentNullException("executionContext")
        End If

        ' With no child or no live pass context there is nothing to wait for, so the loop closes
        ' at once.
        If EnabledActivities.Count = 0 Then
            Return ActivityExecutionStatus.Closed
        End If

        Dim enabledActivity As Activity = EnabledActivities(0)

        Dim innerContext As ActivityExecutionContext = executionContext.ExecutionContextManager.GetExecutionContext(enabledActivity)

        If innerContext Is Nothing Then
            Return ActivityExecutionStatus.Closed

        End If
        If innerContext.Activity.ExecutionStatus = ActivityExecutionStatus.Executing Then

            ' Returning Canceling keeps this activity open until the child's Closed event reaches
            ' OnEvent, where TryNextIteration refuses to continue and the activity closes.
            innerContext.CancelActivity(innerContext.Activity)
        End If

        Return ActivityExecutionStatus.Canceling
    End Function

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        If executionContext Is Nothing Then
            Throw New ArgumentNullException("executionContext")
        End If

        ' The first pass starts without evaluating Condition, so a present child runs at least
        ' once. Executing tells the runtime to wait for OnEvent.
        If TryNextIteration(executionContext, False) Then
            Return ActivityExecutionStatus.Executing
        Else
            Return ActivityExecutionStatus.Closed
        End If
    End Function

    Private Function TryNextIteration(ByVal context As ActivityExecutionContext, ByVal evaluateCondition As Boolean) As Boolean
        ' A loop that is canceling or faulting starts no new pass, even if the condition still
        ' holds.
        If ExecutionStatus = ActivityExecutionStatus.Canceling OrElse ExecutionStatus = ActivityExecutionStatus.Faulting Then
            Return False
        End If

        If evaluateCondition AndAlso Not Condition.Evaluate(Me, context) Then
            Return False
        End If

        If EnabledActivities.Count > 0 Then
            ' Each pass gets its own context and copy of the child. Registering for Closed before
            ' executing ensures OnEvent receives the close.
            Dim innerActivityContext As ActivityExecutionContext = context.ExecutionContextManager.CreateExecutionContext(EnabledActivities(0))
            innerActivityContext.Activity.RegisterForStatusChange(Activity.ClosedEvent, Me)
            innerActivityContext.ExecuteActivity(innerActivityContext.Activity)
        End If

        Return True
    End Function

#End Region

End Class

#End Region

' Reduces the multi-line Text property to the lines that match at least one of up to three regular
' expressions, and writes the result back to Text. Execute keeps the execution context and calls
' ProcessText only when a DefaultConfigurationService is available. ProcessText first drops
' patterns that fail to compile, then filters the lines and rejoins them with the input's own line
' break.
Imports System
Imports System.CodeDom
Imports System.ComponentModel
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports TORTERIO.PM.Helpers

<Serializable> _
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<Designer(GetType(DefaultActivityDesigner))> _
Public Class FilterText
    Inherits System.Workflow.ComponentModel.CompositeActivity

    ''' <summary>
    ''' These are dependency properties, so Text can be bound as both input and output and each
    ''' filter can be set in the designer.
    ''' </summary>
    Public Shared TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(System.String), GetType(FilterText))
    Public Shared RegexFilter1Property As DependencyProperty = DependencyProperty.Register("RegexFilter1", GetType(System.String), GetType(FilterText))
    Public Shared RegexFilter2Property As DependencyProperty = DependencyProperty.Register("RegexFilter2", GetType(System.String), GetType(FilterText))
    Public Shared RegexFilter3Property As DependencyProperty = DependencyProperty.Register("RegexFilter3", GetType(System.String), GetType(FilterText))

    ''' <summary>
    ''' InitializeComponent gives each new instance the default name "FilterText".
    ''' </summary>
    Sub New()
        InitializeComponent()
    End Sub

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property Text As String
        Get
            Return CStr(GetValue(TextProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TextProperty, value)
        End Set
    End Property

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property RegexFilter1 As String
        Get
            Return CStr(GetValue(RegexFilter1Property))
        End Get
        Set(ByVal value As String)
            SetValue(RegexFilter1Property, value)
        End Set
    End Property

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property RegexFilter2 As String
        Get
            Return CStr(GetValue(RegexFilter2Property))
        End Get
        Set(ByVal value As String)
            SetValue(RegexFilter2Property, value)
        End Set
    End Property

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property RegexFilter3 As String
        Get
            Return CStr(GetValue(RegexFilter3Property))
        End Get
        Set(ByVal value As String)
            SetValue(RegexFilter3Property, value)
        End Set
    End Property

    ''' <summary>
    ''' Because the field is NonSerialized, the context is not persisted with the activity and is
    ''' Nothing after deserialization.
    ''' </summary>
    <NonSerialized()> _
    Private executionContext As ActivityExecutionContext

    Protected Overrides Function Execute(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))

        Me.executionContext = executionContext

        If Not configService Is Nothing Then
            Dim ds As XMLStructure.TORTERIODataSource = configService.GetOrCreateDatasource("FM")
            Dim workflow As BaseSequentialWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            ProcessText()
        End If
        Return ActivityExecutionStatus.Closed
    End Function

    Private Sub ProcessText()
        ' The HashSet drops duplicate patterns, so the same expression in two slots is tested only
        ' once.
        Dim filters = New HashSet(Of String)({RegexFilter1, RegexFilter2, RegexFilter3})
        ' Patterns that the Regex constructor rejects are removed, including a Nothing pattern,
        ' which raises ArgumentNullException. An invalid pattern is thereby ignored instead of
        ' failing the activity.
        filters.RemoveWhere(Function(rx)
                                Try
                                    Dim regEx = New System.Text.RegularExpressions.Regex(rx)
                                    Return False
                                Catch ex As Exception
                                    Return True
                                End Try
                            End Function)

        ' If every filter was removed, Text is left as it is. A Nothing Text stays Nothing.
        If Me.Text Is Nothing OrElse filters.Count = 0 Then Return

        ' Lines are split at CRLF, CR or LF, so "a\r\nb" gives "a" and "b".
        Dim lines = Me.Text.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
        ' CRLF wins if it is present, then LF, else CR. Mixed input such as "a\r\nb\nc" therefore
        ' comes out with CRLF between all kept lines.
        Dim lineBreak = If(Me.Text.Contains(vbCrLf), vbCrLf, If(Me.Text.Contains(vbLf), vbLf, vbCr))
        ' IsMatch is unanchored, so a pattern matching anywhere in a line keeps that line. If no
        ' line matches, Text becomes an empty string.
        Dim filtered = lines.Where(Function(l) filters.Any(Function(rx) System.Text.RegularExpressions.Regex.IsMatch(l, rx)))

        ' Kept lines are joined with the line break used in the input. For example,
        ' "a\rb\rc" with only a and c matching becomes "a\rc".
        Me.Text = String.Join(lineBreak, filtered)
    End Sub

    Private Sub InitializeComponent()
        Me.Name = "FilterText"
    End Sub

End Class

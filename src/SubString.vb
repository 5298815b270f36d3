' Copies a slice of Input into Output, chosen by a zero-based StartIndex and a Length in
' characters. The slice is taken only when the workflow implements IBaseWorkflowActivity. Before
' that, the workflow is given an empty TagData collection if it lacks one.
Imports System.Workflow.ComponentModel
Imports TORTERIO.XMLStructure
Imports System.ComponentModel
<Serializable()> Public Class SubString
    Inherits Activity

    Public Shared InputProperty As DependencyProperty = DependencyProperty.Register("Input", GetType(String), GetType(SubString))
    Public Shared StartIndexProperty As DependencyProperty = DependencyProperty.Register("StartIndex", GetType(Integer), GetType(SubString))
    Public Shared LengthProperty As DependencyProperty = DependencyProperty.Register("Length", GetType(Integer), GetType(SubString))
    Public Shared OutputProperty As DependencyProperty = DependencyProperty.Register("Output", GetType(String), GetType(SubString))

    ''' <summary>
    ''' Output is read-only only in the designer's property grid, and Execute assigns it directly.
    ''' </summary>
    <Category("SubString"), DisplayName("Input"), Browsable(True), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property Input() As String
        Get
            Return CType(GetValue(InputProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(InputProperty, value)
        End Set
    End Property

    <Category("SubString"), DisplayName("StartIndex"), Browsable(True), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property StartIndex() As Integer
        Get
            Return CType(GetValue(StartIndexProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(StartIndexProperty, value)
        End Set
    End Property

    <Category("SubString"), DisplayName("Length"), Browsable(True), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property Length() As Integer
        Get
            Return CType(GetValue(LengthProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(LengthProperty, value)
        End Set
    End Property

    <Category("SubString"), DisplayName("Output"), ReadOnlyAttribute(True), Browsable(True), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property Output() As String
        Get
            Return CType(GetValue(OutputProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(OutputProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim workflow As Activity = WorkflowHelper.GetWorkflowFromContext(executionContext)
        If TypeOf workflow Is IBaseWorkflowActivity Then
            ' This TagData initialization changes the workflow and does not feed into the
            ' substring computed below.
            If CType(workflow, IBaseWorkflowActivity).TagData Is Nothing Then
                CType(workflow, IBaseWorkflowActivity).TagData = New Collections.Specialized.NameValueCollection
            End If
            ' For Input "ABCDEF", StartIndex 2 and Length 3, the result is "CDE". String.Substring
            ' throws ArgumentOutOfRangeException when either value is negative or when StartIndex
            ' plus Length exceeds the input length, as with StartIndex 4 and Length 3 on "ABCDEF".
            ' A Length of 0 yields an empty string.
            Output = Input.Substring(StartIndex, Length)
        End If
        ' Output is left unchanged when the workflow does not implement IBaseWorkflowActivity.
        Return MyBase.Execute(executionContext)
    End Function

End Class

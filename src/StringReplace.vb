' Writes Input into Output with every occurrence of OldValue replaced by NewValue. The replacement
' runs only when the workflow implements IBaseWorkflowActivity. In that case the workflow's
' TagData is first given an empty collection if it has none.
Imports System.Workflow.ComponentModel
Imports TORTERIO.XMLStructure
Imports System.ComponentModel
<Serializable()> Public Class StringReplace
    Inherits Activity

    Public Shared InputProperty As DependencyProperty = DependencyProperty.Register("Input", GetType(String), GetType(StringReplace))
    Public Shared OldValueProperty As DependencyProperty = DependencyProperty.Register("OldValue", GetType(String), GetType(StringReplace))
    Public Shared NewValueProperty As DependencyProperty = DependencyProperty.Register("NewValue", GetType(String), GetType(StringReplace))
    Public Shared OutputProperty As DependencyProperty = DependencyProperty.Register("Output", GetType(String), GetType(StringReplace))

    ''' <summary>
    ''' The attributes group these properties under "StringReplace" in the designer's property grid.
    ''' Output is marked read-only there, although code can still set it.
    ''' </summary>
    <Category("StringReplace"), DisplayName("Input"), Browsable(True), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property Input() As String
        Get
            Return CType(GetValue(InputProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(InputProperty, value)
        End Set
    End Property

    <Category("StringReplace"), DisplayName("OldValue"), Browsable(True), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property OldValue() As String
        Get
            Return CType(GetValue(OldValueProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(OldValueProperty, value)
        End Set
    End Property

    <Category("StringReplace"), DisplayName("NewValue"), Browsable(True), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property NewValue() As String
        Get
            Return CType(GetValue(NewValueProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(NewValueProperty, value)
        End Set
    End Property

    <Category("StringReplace"), DisplayName("Output"), ReadOnlyAttribute(True), Browsable(True), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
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
            ' Creating TagData here changes the workflow, not this activity, and has no effect on
            ' the replacement below.
            If CType(workflow, IBaseWorkflowActivity).TagData Is Nothing Then
                CType(workflow, IBaseWorkflowActivity).TagData = New Collections.Specialized.NameValueCollection
            End If
            ' String.Replace is ordinal and case-sensitive and replaces all occurrences, so Input
            ' "a-b-c" with OldValue "-" and NewValue "+" gives "a+b+c". A NewValue of Nothing
            ' removes the matches, while an OldValue that is Nothing or empty makes Replace throw.
            Output = Input.Replace(OldValue, NewValue)
        End If
        ' When the workflow does not implement the interface, Output keeps whatever value it had
        ' before.
        Return MyBase.Execute(executionContext)
    End Function

End Class

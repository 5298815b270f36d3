' Defines an activity that asks for text in a modal input box, stores the answer in Text and
' finishes at once.
Imports System.Workflow.ComponentModel
Imports System.ComponentModel

<Global.System.Serializable()> _
Partial Public Class ConsoleRead
    Inherits Activity

    ''' <summary>
    ''' Registered as a dependency property, so other activities in the workflow can bind to the
    ''' answer.
    ''' </summary>
    Public Shared TextProperty As System.Workflow.ComponentModel.DependencyProperty = DependencyProperty.Register("Text", GetType(System.String), GetType(ConsoleRead))

    <Description("Text")> _
    <Category("Custom Property")> _
    <Browsable(True)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Text() As String
        Get
            Return CType(Me.GetValue(ConsoleRead.TextProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(ConsoleRead.TextProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        ' InputBox blocks until the dialog closes. A cancelled dialog returns an empty string,
        ' which is stored as the answer.
        Me.SetValue(ConsoleRead.TextProperty, InputBox("Brandschutz erledigt?"))
        Return ActivityExecutionStatus.Closed
    End Function
End Class

Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Serialization
Imports System.ComponentModel
Imports System.ComponentModel.Design

<Global.System.Serializable()> _
Partial Public Class ConsoleWrite
    Inherits Activity

    ''' <summary>
    ''' Registers Text as a dependency property, so its value is kept in the activity's property
    ''' store and not in a field. No default metadata is given, so the value is Nothing until it is
    ''' set.
    ''' </summary>
    Public Shared TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(System.String), GetType(ConsoleWrite))

    ''' <summary>
    ''' These attributes show Text in the designer's property grid under "Custom Property" and have
    ''' the designer serialize its value.
    ''' </summary>
    <Description("Text")> _
    <Category("Custom Property")> _
    <Browsable(True)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Text() As String
        Get
            Return CType(Me.GetValue(ConsoleWrite.TextProperty), String)
        End Get

        Set(ByVal value As String)
            Me.SetValue(ConsoleWrite.TextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Runs synchronously. Returning Closed right after the write tells the runtime that the
    ''' activity is finished, so nothing is scheduled to wait for.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        ' Writes to the process console. A Nothing Text writes an empty line.
        Console.WriteLine(Me.GetValue(ConsoleWrite.TextProperty))
        Return ActivityExecutionStatus.Closed
    End Function
End Class

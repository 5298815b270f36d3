' Turns multi-line text into HTML line breaks while running as a workflow activity: Execute reads
' MessageIn and writes the result to MessageOut. Trim removes every leading and trailing CR or LF
' character one by one, and each inner CR-LF pair then becomes <br/>, while a lone LF stays as it
' is. Example: CRLF, "a", CRLF, "b", LF becomes "a<br/>b".
Imports System.Workflow.ComponentModel
Imports System.ComponentModel

<Serializable()> _
Public Class LogLineBreak
    Inherits Activity


#Region "Parameter MessageIn"

    ''' <summary>
    ''' Defaults to an empty string, so an unset input yields an empty MessageOut.
    ''' </summary>
    Public Shared MessageInProperty As DependencyProperty = _
        DependencyProperty.Register("MessageIn", GetType(System.String), GetType(LogLineBreak), New PropertyMetadata(""))

    Public Property MessageIn() As String
        Get
            Return CType(MyBase.GetValue(MessageInProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(MessageInProperty, value)
        End Set
    End Property

#End Region


#Region "Parameter MessageOut"

    Public Shared MessageOutProperty As DependencyProperty = _
        DependencyProperty.Register("MessageOut", GetType(System.String), GetType(LogLineBreak), New PropertyMetadata(""))

    ' The ReadOnly attribute indicates the value cannot be set the 'Properties Window'. You
    ' can still set the value from code.
    <[ReadOnly](True)> _
    Public Property MessageOut() As String
        Get
            Return CType(MyBase.GetValue(MessageOutProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(MessageOutProperty, value)
        End Set
    End Property


#End Region


    ''' <summary>
    ''' Execute the activity
    ''' </summary>
    ''' <param name="executionContext">The executionContext.</param>
    ''' <returns>Activity ExecutionStatus.Closed.</returns>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus


        ' Zeilenumbrüche:  
        MessageOut = MessageIn.Trim(vbCrLf.ToCharArray()).Replace(vbCrLf, "<br/>")

        Return ActivityExecutionStatus.Closed

    End Function

End Class

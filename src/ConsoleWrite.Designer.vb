<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ConsoleWrite
    Inherits System.Workflow.ComponentModel.Activity

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitializeComponent()
        Me.Name = "ConsoleWrite"
    End Sub

End Class

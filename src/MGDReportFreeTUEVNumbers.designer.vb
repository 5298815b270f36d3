<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MGDReportFreeTUEVNumbers
   Inherits Global.System.Workflow.ComponentModel.Activity

#Region "Designer generated code"

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("", "")> _
    Private Sub InitializeComponent()
        Me.Name = "MGDReportFreeTUEVNumbers"

    End Sub

#End Region

End Class

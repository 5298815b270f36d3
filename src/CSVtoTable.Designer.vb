<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CsvToTable
    'NOTE: The following procedure is required by the workflow designer
    'It can be modified using the workflow designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub InitializeComponent()
        Me.Name = "CsvToTable"
    End Sub

End Class

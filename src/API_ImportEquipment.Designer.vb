<System.Serializable()> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class API_ImportEquipment
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub InitializeComponent()
		Me.Name = "API_ImportEquipment"
	End Sub

End Class

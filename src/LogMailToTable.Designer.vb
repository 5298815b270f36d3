Partial Public Class LogMailToTable
    Inherits System.Workflow.ComponentModel.Activity

#Region "Component Designer generated code"

    'Required by the Workflow Designer
    Private Sub InitializeComponent()
        Me.Name = "LogMailToTable"
    End Sub


#End Region
End Class

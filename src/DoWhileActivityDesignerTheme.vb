' Gives the do-while activity designer its theme, linked to it by the ActivityDesignerTheme
' attribute: no drop shadow, connectors that end in an arrow, and a dashed border over the base
' composite theme.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Design
Imports System.Workflow.ComponentModel.Design

Public Class DoWhileActivityDesignerTheme
    Inherits System.Workflow.ComponentModel.Design.CompositeDesignerTheme

    Public Sub New(ByVal theme As System.Workflow.ComponentModel.Design.WorkflowTheme)
        MyBase.New(theme)
        Me.ShowDropShadow = False
        Me.ConnectorStartCap = System.Workflow.ComponentModel.Design.LineAnchor.None
        Me.ConnectorEndCap = System.Workflow.ComponentModel.Design.LineAnchor.ArrowAnchor
        Me.ForeColor = Color.FromArgb(255, 82, 138, 247)
        Me.BorderColor = Color.FromArgb(255, 224, 224, 224)
        Me.BorderStyle = DashStyle.Dash
        ' Alpha 0 at both gradient ends leaves the background fully transparent.
        Me.BackColorStart = Color.FromArgb(0, 0, 0, 0)
        Me.BackColorEnd = Color.FromArgb(0, 0, 0, 0)
    End Sub
End Class

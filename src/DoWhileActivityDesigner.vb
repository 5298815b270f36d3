Imports System.Workflow.ComponentModel.Design

<ActivityDesignerTheme(GetType(DoWhileActivityDesignerTheme))>
Partial Public Class DoWhileActivityDesigner

End Class

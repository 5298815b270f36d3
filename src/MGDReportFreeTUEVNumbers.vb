' Workflow activity that lists the entries from the FM data source whose count of free reserved
' TUEV numbers is below five and stores the list, wrapped in a pre block, in the Text property.
Imports System.Workflow.ComponentModel
Imports DOX.Framework.Core.ModuleLayers.GNR
Imports DOX.Framework.Core.ModuleLayers.WI

<Serializable()> Partial Public Class MGDReportFreeTUEVNumbers
    Inherits Activity

    Public Shared TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(MGDReportFreeTUEVNumbers))

    Public Property Text() As String
        Get
            Return CType(Me.GetValue(TextProperty), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(TextProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim ConfigService As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If ConfigService IsNot Nothing Then
            Dim dtNumbers As DataTable = DBLayerMGD.SelectFreeReservedTuevNumbers(ConfigService.GetOrCreateDatasource("FM"))
            Dim sText As String = ""
            If dtNumbers IsNot Nothing AndAlso dtNumbers.Rows.Count > 0 Then
                For Each dr As DataRow In dtNumbers.Rows
                    ' Only counts up to 4 are listed, so a row with FreeNumbers = 5 is skipped.
                    ' Each line is FULL_NAME, three tabs, the count and CRLF.
                    If dr("FreeNumbers") < 5 Then
                        sText &= dr("FULL_NAME").ToString & ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & dr("FreeNumbers") & ControlChars.CrLf
                    End If
                Next
            End If
            ' With no qualifying rows Text becomes an empty pre block; when no configuration
            ' service is found Text keeps its earlier value.
            Text = "<pre>" & sText & "</pre>"
        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class

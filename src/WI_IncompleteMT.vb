' Closes every maintenance instance returned by DBLayerWI.SelectIncompleteMaintains. When
' ATVStatusNum is positive, it also sets the assigned order's StatusNum to that value.
' UseDateRemindAsNextDate is passed unchanged to the selection. A failure ends the loop and is
' reported as an error event, and the activity returns Closed in every case.
Imports log4net
Imports System.Workflow.ComponentModel
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.Modules
Imports System.ComponentModel.Design
Imports System.Data.Common
Imports DOX.Framework.Core.ModuleLayers.WI
Imports TORTERIO.PM.Runtime.ClientInterface

<Serializable()> _
Public Class WI_IncompleteMT
    Inherits Activity

    Public Shared UseDateRemindAsNextDateProperty As DependencyProperty = DependencyProperty.Register("UseDateRemindAsNextDate", GetType(Boolean), GetType(WI_IncompleteMT), _
                                                      New PropertyMetadata(False))

    ''' <summary>
    ''' The default of 0, or any negative value, turns off the order status update.
    ''' </summary>
    Public Shared ATVStatusNumProperty As DependencyProperty = DependencyProperty.Register("ATVStatusNum", GetType(Integer), GetType(WI_IncompleteMT), _
                                                      New PropertyMetadata(0))

    Public Property UseDateRemindAsNextDate As Boolean
        Get
            Return MyBase.GetValue(UseDateRemindAsNextDateProperty)
        End Get
        Set(ByVal value As Boolean)
            MyBase.SetValue(UseDateRemindAsNextDateProperty, value)
        End Set
    End Property

    Public Property ATVStatusNum As Integer
        Get
            Return MyBase.GetValue(ATVStatusNumProperty)
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(ATVStatusNumProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        Dim instanceService As DefaultConfigurationService = _
                executionContext.GetService(GetType(DefaultConfigurationService))

        If Not instanceService Is Nothing Then
            Dim ds As TORTERIODataSource = instanceService.GetOrCreateDatasource("FM")

            Dim wi = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)

            Try
                Dim ins_dt = DBLayerWI.SelectIncompleteMaintains(ds, UseDateRemindAsNextDate)

                For Each dr As DataRow In ins_dt.Rows
                    ' Instances are closed one at a time under the workflow's CreateUserId. This
                    ' method opens no transaction, so rows closed before a failure stay closed.
                    DBLayerWI.CloseMaintainInstance(ds, CInt(dr("INS_ID")), True, False, Nothing, Nothing, wi.CreateUserId, True)

                    If ATVStatusNum > 0 Then
                        ' Only the first assigned row's AuftragID is used when several are
                        ' returned.
                        Dim dtAuftragBewegung = FMAuftragsverwaltung.GetAssignedAuftrag(ds, CInt(dr("INS_ID")))
                        If Not dtAuftragBewegung Is Nothing AndAlso dtAuftragBewegung.Rows.Count > 0 Then
                            Dim AuftragID As Integer = CInt(dtAuftragBewegung.Rows(0).Item("AuftragID"))

                            Dim vAuftrag = FMAuftragsverwaltung.GetAuftragFromID(ds, AuftragID)

                            ' Saves only when the status differs: with ATVStatusNum 3, an order
                            ' already at 3 is left untouched, while one at 2 is set to 3 and
                            ' saved.
                            If Not vAuftrag Is Nothing AndAlso vAuftrag.Item("StatusNum") <> ATVStatusNum Then
                                vAuftrag.Item("StatusNum") = ATVStatusNum
                                FMAuftragsverwaltung.SaveAuftrag(ds, vAuftrag.Row, wi.CreateUserId)
                            End If
                        End If
                    End If

                Next
            Catch ex As Exception

                ' Without a resolved workflow, the exception is dropped without an error event.
                If Not wi Is Nothing Then
                    PMClient.CreateErrorEvent(ds, ex, wi.EventSenderId, wi.Bereich, wi.SubBereich)
                End If
            End Try


        End If

        Return System.Workflow.ComponentModel.ActivityExecutionStatus.Closed
    End Function
End Class

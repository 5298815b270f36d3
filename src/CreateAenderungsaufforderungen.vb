Imports System.Workflow.ComponentModel
Imports log4net
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports DOX.Framework.Core
Imports TORTERIO.FM.BLL
Imports TORTERIO.PM.Runtime.ClientInterface
Imports System.Data.SqlClient
Imports System.ComponentModel.Design

<Serializable()> _
Public Class CreateAenderungsaufforderungen
    Inherits Activity
    <NonSerialized()> _
    Friend Log As ILog

    ''' <summary>
    ''' Raises one IGP Change event for each private device check (HID contains "PRIVAT-") whose
    ''' person field contains a PNR with an open change. The open changes are marked as done first
    ''' and handled by that mark, so a change recorded meanwhile stays open for the next run.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim cfg As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If Not cfg Is Nothing Then
            Dim ds As TORTERIODataSource = cfg.GetOrCreateDatasource("FM")
            Log = LogManager.GetLogger(GetType(CreateAenderungsaufforderungen))
            Try
                ds.BeginTransaction()
                Dim stamp As DateTime = CType(ds.RunQuery("SELECT GETDATE()").Rows(0)(0), DateTime)
                ds.ExcecuteNonQuery("UPDATE t_fms_person_changetracking set BEARBDAT = @stamp WHERE BEARBDAT is NULL", ds.GetNewParameter("@stamp", stamp))
                Dim sql As String = "SELECT *, TORTERIO_DOX.GetFullElementName(el.HID, ' - ', 0) as FullName" & vbCrLf
                sql &= "from torterio_dox.OT_INTERNE_ELPRUEF as el" & vbCrLf
                ' Substring match on the PNR: a check that lists several changed persons joins
                ' once per change, so the same device can get several events.
                sql &= "inner join t_fms_person_changetracking as pch on el.pers_pnr like '%' + pch.IPA_PNR + '%'" & vbCrLf
                sql &= "where el.hid like '%PRIVAT-%' and pch.BEARBDAT = @stamp" & vbCrLf
                Dim dt As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@stamp", stamp))
                For Each dr As DataRow In dt.Rows
                    PMClient.CreateEvent(ds, "IGP", "Change", dr("HID").ToString, dr("FullName").ToString, Nothing, 0)
                Next
                ' If creating an event fails, the rollback undoes the mark of this run,
                ' so the changes stay open for the next run.
                ds.CommitTransaction()
            Catch ex As Exception
                ds.RollbackTransaction()
                Log.Error(ex.ToString, ex)
            End Try
        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class

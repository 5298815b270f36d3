' For the RG_ID given, calls spSelectMassnahmeForRG and writes one XML file per returned row into
' ExportPath, named after a single run timestamp and the row's MN_ID. Any exception in the query
' or the loop is logged and reported as an error event through PMClient with the workflow's sender
' id and areas, and the activity still closes. ExportPath is not checked first, and files written
' before a failure stay in place.
Imports log4net
Imports System.Workflow.ComponentModel
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.XMLStructure

<Serializable()> _
Public Class MassnahmenExport
    Inherits Activity

    Public Shared RG_IDProperty As DependencyProperty = DependencyProperty.Register("RG_ID", GetType(String), GetType(MassnahmenExport), New PropertyMetadata(""))
    Public Shared ExportPathProperty As DependencyProperty = DependencyProperty.Register("ExportPath", GetType(String), GetType(MassnahmenExport), New PropertyMetadata(""))


    Public Property RG_ID() As String
        Get
            Return CStr(MyBase.GetValue(RG_IDProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(RG_IDProperty, value)
        End Set
    End Property

    Public Property ExportPath() As String
        Get
            Return CStr(MyBase.GetValue(ExportPathProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(ExportPathProperty, value)
        End Set
    End Property
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim log As ILog = LogManager.GetLogger(GetType(MassnahmenExport))

        Dim runtime As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

        Dim ds As TORTERIODataSource
        Dim bwaID As IBaseWorkflowActivity
        If Not runtime Is Nothing Then
            ds = runtime.GetOrCreateDatasource("FM")
            ' Resolved before the Try so the Catch can use its EventSenderId, Bereich and
            ' SubBereich.
            bwaID = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)

            Try
                Dim dt As DataTable = ds.ExcecuteProcedureQuery("[dbo].[spSelectMassnahmeForRG]", New Data.Common.DbParameter() {ds.GetNewParameter("@rgid", RG_ID)})
                ' Taken once, so every file of a run shares one prefix and only MN_ID tells them
                ' apart; two rows with the same MN_ID write the same file.
                Dim timestamp As String = TORTERIO.BLL.FMCommon.ToX14Date(Now)
                For Each iL As DataRow In dt.Rows
                    ' A missing or empty ExportPath makes this call throw, which lands in the
                    ' Catch below.
                    Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(IO.Path.Combine(ExportPath, timestamp & "_" & iL("MN_ID").ToString() & ".xml"))
                    writer.WriteStartDocument()
                    writer.WriteStartElement("Massnahme")
                    writer.WriteElementString("Verantwortlicher", iL("Pers_durch_pnr").ToString())
                    writer.WriteElementString("Istzustand", iL("Abweichung").ToString())
                    writer.WriteElementString("Prioritaet", iL("Risiko").ToString())
                    ' ddat must parse as an X14 date; a failure stops the loop at this row.
                    writer.WriteElementString("Solltermin", TORTERIO.BLL.FMCommon.FromX14Date(iL("ddat").ToString()).ToString("yyyy-MM-dd"))
                    writer.WriteElementString("Thema", iL("Obergruppe").ToString())
                    writer.WriteElementString("Massnahmenvorschlag", iL("Massnahme").ToString())
                    writer.WriteElementString("brandschutzbuchid", iL("MN_ID").ToString())
                    writer.WriteElementString("Ersteller", iL("Ersteller").ToString())
                    writer.WriteElementString("MassnahmeOrt", iL("PLZ").ToString() & " " & iL("Ort").ToString() & ", " & iL("Strasse").ToString() & " " & iL("Nr").ToString())
                    writer.WriteElementString("TextGesteinh", iL("TextGesteinh").ToString())
                    writer.WriteElementString("Gesteinh", iL("Gesteinh").ToString())
                    writer.WriteEndElement()
                    writer.WriteEndDocument()
                    writer.Flush()
                    writer.Close()
                    writer.Dispose()
                    End Using

                Next
            Catch ex As Exception
                log.Error("Fehler beim Massnahmenexport.", ex)
                ' Reports the failure through PMClient with the workflow's sender id and areas,
                ' besides the log entry.
                PMClient.CreateErrorEvent(ds, ex, bwaID.EventSenderId, bwaID.Bereich, bwaID.SubBereich)
            End Try
        End If
        ' Returned whether or not the export failed.
        Return ActivityExecutionStatus.Closed
    End Function
End Class

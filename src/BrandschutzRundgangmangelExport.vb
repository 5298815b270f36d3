' For each row of spGetBrandschutzRundgangMangel, writes one XML file with a Massnahme element
' into ExportPath and then records that row's RundgangMangelID in
' T_Brandschutzbuch_RundgangExport. File names combine a per-row timestamp with the ID. When the
' configuration service is missing or ExportPath is not an existing directory, nothing is
' exported. Exceptions from the procedure call, the file writing or the insert are not caught here
' and leave Execute.
Imports log4net
Imports System.Workflow.ComponentModel
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.XMLStructure

<Serializable()> _
Public Class BrandschutzRundgangmangelExport
    Inherits Activity

    ''' <summary>
    ''' With the default "", Directory.Exists fails and the activity exports nothing.
    ''' </summary>
    Public Shared ExportPathProperty As DependencyProperty = DependencyProperty.Register("ExportPath", GetType(String), GetType(BrandschutzRundgangmangelExport), New PropertyMetadata(""))


    Public Property ExportPath() As String
        Get
            Return CStr(MyBase.GetValue(ExportPathProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(ExportPathProperty, value)
        End Set
    End Property
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim log As ILog = LogManager.GetLogger(GetType(BrandschutzRundgangmangelExport))

        Dim runtime As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

        If Not runtime Is Nothing Then
            Dim ds As TORTERIODataSource = runtime.GetOrCreateDatasource("FM")

            If IO.Directory.Exists(ExportPath) Then

                Dim dt As DataTable = ds.ExcecuteProcedureQuery("[dbo].[spGetBrandschutzRundgangMangel]")
                For Each iL As DataRow In dt.Rows

                    ' Taken per row, so files from one run can carry different prefixes; the ID
                    ' keeps the names apart.
                    Dim timestamp As String = TORTERIO.BLL.FMCommon.ToX14Date(Now)
                    Dim fileName As String = IO.Path.Combine(ExportPath, timestamp & "_" & iL("RundgangMangelID").ToString() & ".xml")
                    ' XmlWriter.Create overwrites a file of the same name.
                    Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(fileName)
                    Try
                    writer.WriteStartDocument()
                    writer.WriteStartElement("Massnahme")

                    writer.WriteElementString("brandschutzbuchid", iL("RundgangMangelID").ToString())
                    writer.WriteElementString("TextGesteinh", iL("Wirtschaftskoerper").ToString())
                    ' The address is built as "PLZ Ort, Strasse Nr"; empty or null columns leave
                    ' only the separators.
                    writer.WriteElementString("MassnahmeOrt", iL("PLZ").ToString() & " " & iL("Ort").ToString() & ", " & iL("Strasse").ToString() & " " & iL("Nr").ToString())
                    ' Behebungsfrist must parse as an X14 date; a failure is caught below, and the
                    ' partial file is deleted.
                    writer.WriteElementString("Solltermin", TORTERIO.BLL.FMCommon.FromX14Date(iL("Behebungsfrist").ToString()).ToString("yyyy-MM-dd"))
                    writer.WriteElementString("Thema", iL("art").ToString())
                    writer.WriteElementString("Istzustand", iL("Beschreibung").ToString())
                    writer.WriteElementString("Massnahmenvorschlag", iL("Massnahmenvorschlag").ToString())
                    writer.WriteElementString("Verantwortlicher", iL("pnrExtern").ToString())
                    writer.WriteElementString("Prioritaet", iL("Prioritaet").ToString())
                    writer.WriteElementString("Ersteller", iL("Ersteller").ToString())

                    writer.WriteEndElement()
                    writer.WriteEndDocument()
                    writer.Flush()
                    writer.Close()
                    writer.Dispose()
                    Catch
                        ' Closing first releases the file handle so the partial file can be
                        ' deleted before the exception is rethrown.
                        writer.Close()
                        IO.File.Delete(fileName)
                        Throw
                    End Try
                    End Using
                    ' The export row is written only after the file is closed, so a failed write
                    ' leaves that deficiency unlogged. The failed row's file is removed and the
                    ' exception ends the loop; the files and log rows from earlier rows stay.
                    Dim sql As String = "insert into T_Brandschutzbuch_RundgangExport (RundgangmangelID) values (@id)"
                    ' Passes the procedure's raw RundgangMangelID value as the parameter.
                    ds.RunQuery(sql, New Data.Common.DbParameter() {ds.GetNewParameter("@id", iL("RundgangMangelID"))})

                Next
            End If

        End If
        Return ActivityExecutionStatus.Closed
    End Function
End Class

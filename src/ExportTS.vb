' Exports one HTML file per element UID by filling a template with room data from the FM data
' source. Execute runs one SQL query that joins rooms to their element UIDs and to persons and
' departments. It groups the rows by ITEM_UID, empties the export folder, then writes each group's
' values into the template's placeholders. An empty ExportFolder makes it do nothing. Failures
' become an error event and never fault the activity, which returns Closed on every path.
Imports System.IO
Imports log4net
Imports System.Workflow.ComponentModel
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.Modules
Imports System.ComponentModel.Design
Imports System.Data.OleDb
Imports System.Text
Imports TORTERIO.PM.Runtime.ClientInterface

<Serializable()> _
Public Class ExportTS
    Inherits Activity

    Public Shared ExportFolderProperty As DependencyProperty = DependencyProperty.Register("ExportFolder", GetType(String), GetType(ExportTS), _
                                                      New PropertyMetadata(""))
    Public Shared TemplateFileProperty As DependencyProperty = DependencyProperty.Register("TemplateFile", GetType(String), GetType(ExportTS), _
                                                                                           New PropertyMetadata(""))

    Public Property ExportFolder As String
        Get
            Return MyBase.GetValue(ExportFolderProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(ExportFolderProperty, value)
        End Set
    End Property

    Public Property TemplateFile As String
        Get
            Return MyBase.GetValue(TemplateFileProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(TemplateFileProperty, value)
        End Set
    End Property


    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        Dim instanceService As DefaultConfigurationService = _
                executionContext.GetService(GetType(DefaultConfigurationService))

        If Not instanceService Is Nothing Then
            Dim ds As TORTERIODataSource = instanceService.GetOrCreateDatasource("FM")

            Dim wi = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)

            Try
                If Not ExportFolder = String.Empty Then
                    Dim query As String = ""

                    ' The query yields one row per room and person. The left join keeps rooms with
                    ' no matching person, whose NAME is then null. The outer apply adds at most
                    ' one department per room, and when present it takes precedence over the
                    ' person's department through isnull.
                    query += "select " & vbNewLine
                    query += "qrr.RKV_ID,elemuid.ITEM_UID," & vbNewLine
                    query += "qrr.TUERSNR,qrr.NUTZUNG," & vbNewLine
                    query += "" & vbNewLine
                    query += "detail.PersonNAME as NAME," & vbNewLine
                    query += "isnull(grob.Abteilung,detail.Abteilung) as Abteilung" & vbNewLine
                    query += "" & vbNewLine
                    query += "from QRR_RAUM qrr" & vbNewLine
                    ' Only element UIDs with GEOM_TYPE 'A' and GEWERK_ID 49 are joined, and as an
                    ' inner join this drops rooms without such a UID.
                    query += "inner join rkv.T_ITEMS_ELEMENT_UID elemuid on qrr.RKV_ID = elemuid.RKV_ID and elemuid.GEOM_TYPE='A' and elemuid.GEWERK_ID=49" & vbNewLine
                    query += "left join" & vbNewLine
                    query += "(" & vbNewLine
                    query += vbTab & "select" & vbTab & "rtrim(fms.VNAM) + ' ' + rtrim(fms.FNAM) as PersonNAME," & vbNewLine
                    query += vbTab & vbTab & vbTab & "dabt.NAME_LANG as Abteilung," & vbNewLine
                    query += vbTab & vbTab & vbTab & "dbr.RKV_ID" & vbNewLine
                    query += vbTab & "from " & vbNewLine
                    query += vbTab & "T_FM_BELEGPERS_RAUM dbr" & vbNewLine
                    query += vbTab & "inner join T_FM_VERSION dbver on left(dbr.RKV_ID,10) = dbver.RKV_ID and dbver.Bestand <> 0 and dbver.BER_ID=2 and dbver.ID = dbr.VERSION_ID" & vbNewLine
                    query += vbTab & "inner join T_FM_BELEGPERS  db on dbr.RAUMNR = db.RAUMNR and dbr.VERSION_ID = db.VERSION_ID" & vbNewLine
                    query += vbTab & "inner join T_FM_ABTEILUNG dabt on db.ABT_ID = dabt.ID" & vbNewLine
                    query += vbTab & "inner join T_FMS_Person fms on db.PNR = fms.PNR and db.DVERNR=fms.DVERNR" & vbNewLine
                    ' Person rows are kept only where apfrei is null or 0 and desk is null or
                    ' non-zero.
                    query += vbTab & "where isnull(db.apfrei,0)=0 and (isnull(db.desk,0) <> 0 OR db.desk is null)" & vbNewLine
                    query += ") as detail on qrr.RKV_ID = detail.RKV_ID" & vbNewLine
                    query += "" & vbNewLine
                    query += "outer apply" & vbNewLine
                    query += "(" & vbNewLine
                    query += vbTab & "select top 1 gabt.NAME_LANG as Abteilung" & vbNewLine
                    query += vbTab & "from T_FM_BELEGFLAECHE gbel" & vbNewLine
                    query += vbTab & "inner join T_FM_VERSION gver on left(gbel.RKV_ID,6) = gver.RKV_ID and gver.Bestand <> 0 and gver.BER_ID=1 and gver.ID = gbel.VERS_ID" & vbNewLine
                    query += vbTab & "inner join T_FM_ABTEILUNG gabt on gbel.BELEG_ID = gabt.ID" & vbNewLine
                    query += vbTab & "where gbel.RKV_ID = qrr.RKV_ID" & vbNewLine
                    query += ") as grob" & vbNewLine
                    ' Sorting by RKV_ID and then PersonNAME fixes the order of names inside each
                    ' group, since the grouping below keeps the source order.
                    query += "order by RKV_ID,detail.PersonNAME"

                    Dim dt = ds.RunQuery(query)

                    ' Groups the rows by ITEM_UID as text; rows u1/Anna, u1/Ben and u2/(no person)
                    ' give two groups, u1 with two rows and u2 with one.
                    Dim rows = From dr As DataRow In dt.Rows Group By elemuid = dr("ITEM_UID").ToString Into persons = Group


                    If Not Directory.Exists(ExportFolder) Then
                        Directory.CreateDirectory(ExportFolder)
                    End If

                    'Bestehende Dateien löschen
                    Dim files() As String = Directory.GetFiles(ExportFolder)
                    ' Deletion runs after the query has succeeded but before the template is read,
                    ' so a missing TemplateFile leaves the folder empty; only top-level files are
                    ' removed and subfolders stay.
                    For Each f In files
                        File.Delete(f)
                    Next

                    ' The template is read once and each group's Replace chain works on its own
                    ' copy, so every output starts from the unmodified text.
                    Dim content = File.ReadAllText(TemplateFile, Encoding.UTF8)

                    For Each row In rows
                        Dim TSNR As String = ""
                        Dim nutzung As String = ""
                        Dim personList As String = ""
                        Dim Abteilung As String = ""
                        ' TSNR, nutzung and Abteilung are overwritten on each row, so the group's
                        ' last row supplies them, while every row appends one paragraph; a null
                        ' NAME becomes an empty paragraph, so group u2 above yields <p></p>.
                        For Each person In row.persons
                            TSNR = person("TUERSNR").ToString
                            nutzung = person("NUTZUNG").ToString
                            Abteilung = person("Abteilung").ToString
                            personList += "<p>" + person("NAME").ToString + "</p>"
                        Next
                        Dim contentout As String = content.Replace("#tsnr#", TSNR)
                        contentout = contentout.Replace("#nutzung#", nutzung)
                        contentout = contentout.Replace("#abteilung#", Abteilung)
                        contentout = contentout.Replace("#personen#", personList)

                        ' The file name is the group key plus .html, so each element UID maps to
                        ' exactly one file, u1.html and u2.html in the example.
                        File.WriteAllText(Path.Combine(ExportFolder, row.elemuid + ".html"), contentout, Encoding.UTF8)
                    Next

                End If


            Catch ex As Exception

                ' The error event is raised only when the workflow could be resolved; otherwise
                ' the exception is dropped without a report.
                If Not wi Is Nothing Then
                    PMClient.CreateErrorEvent(ds, ex, wi.EventSenderId, wi.Bereich, wi.SubBereich)
                End If
            End Try


        End If

        Return System.Workflow.ComponentModel.ActivityExecutionStatus.Closed
    End Function

End Class

' Workflow activity that reprocesses document records whose ID is at least DocumentStartID and
' recomputes their storage location. For each HID-keyed document, the app space is looked up from
' the parent HID. The document's root folder is rebuilt from that app space's document root plus
' the HID segments. The document is then passed as XML to the database function
' fnUpdateDocumentInformation. If the returned destination path differs, the file on disk is moved
' and the record saved. Failures for a single document are logged and skipped; only a failure
' outside the per-row loop faults the activity.
Imports TORTERIO.XMLStructure

Imports TORTERIO.BLL
Imports TORTERIO.BLL.Documents
Imports DOX.Framework.Core
Imports System.Workflow.ComponentModel

<Serializable()> _
Public Class UpdateDocumentInformation
    Inherits Activity


    ''' <summary>
    ''' Lower bound for the ID filter; the default of -1 applies when the workflow never sets it.
    ''' </summary>
    Public Shared DocumentStartIDProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("DocumentStartID", GetType(Integer), GetType(UpdateDocumentInformation), New PropertyMetadata(-1))

    Public Property DocumentStartID() As Integer
        Get
            Return CInt(MyBase.GetValue(UpdateDocumentInformation.DocumentStartIDProperty))
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(UpdateDocumentInformation.DocumentStartIDProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim dcs As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If Not dcs Is Nothing Then
            Dim ds As TORTERIODataSource = dcs.GetOrCreateDatasource("FM")
            Dim WfAc As IBaseWorkflowActivity = Nothing : WfAc = WorkflowHelper.GetWorkflowFromContext(executionContext)

            ' The logger is obtained under another activity's type, so these messages appear under
            ' that logger's name.
            Dim logger As log4net.ILog = log4net.LogManager.GetLogger(GetType(Global.TORTERIO.PM.BasicActivities.AuftragFromTicketing))

            Try

                ' Selects HID documents whose HID starts with 31, plus RKV documents in the
                ' category Auftragsverwaltung.
                Dim dDocs As System.Data.DataTable = ds.RunQuery("select * from ixdoc where ID >= " & DocumentStartID & " and ((RKV = 'HID' and HID like '31%') or (RKV = 'RKV' and Categories = 'Auftragsverwaltung'))")

                ' Caches app-space GUID to document root folder, so each app space is read from
                ' the database once per run.
                Dim newRoots As New Dictionary(Of Guid, String)


                For Each dRow As System.Data.DataRow In dDocs.Rows
                    ' Per-row handler: an exception here is logged and the loop continues with the
                    ' next row.
                    Try
                        Dim iDoc As Documents.Document = DocumentHelper.LoadDocument(CInt(dRow("ID")), ds)
                        If iDoc.KeyType = DocumentHelper.DocumentKeyType.HID Then
                            iDoc.SourceFile = iDoc.DestFile
                            Dim cHid As New HID(iDoc.Key)

                            ' If no app space is assigned to the parent HID, AppSpaceUid and
                            ' RootFolder stay unchanged, but the document still goes through the
                            ' database function below.
                            Dim pHid As HID = cHid.Parent
                            Dim targetAppSpace As String = DataSec.SelectAssignedAppSpaceByRootHID(ds, pHid)
                            If targetAppSpace <> String.Empty Then
                                iDoc.AppSpaceUid = targetAppSpace

                                ' A value that is not a GUID throws here and is caught by the
                                ' per-row handler.
                                Dim appspace As New Guid(targetAppSpace)
                                If Not newRoots.ContainsKey(appspace) Then
                                    Dim asRow As ApplicationSpace = DataAppSpaces.SelectAppSpace(ds, appspace)
                                    newRoots.Add(appspace, asRow.DocumentRootFolder)
                                End If
                                ' For example, an HID text of 31-2-5 becomes 31\2\5 on Windows;
                                ' any invalid path characters are then replaced with underscores.
                                Dim newP As String = cHid.ToString.Replace("-", System.IO.Path.DirectorySeparatorChar)
                                For Each c As Char In System.IO.Path.GetInvalidPathChars
                                    If newP.Contains(CStr(c)) Then
                                        newP = newP.Replace(c, "_"c)
                                    End If

                                Next

                                iDoc.RootFolder = IO.Path.Combine(newRoots(appspace), newP)
                            End If
                            ' The database function returns the recalculated document as XML; only
                            ' its DestFile is compared with the current one.
                            Dim duDoc As Documents.Document = Documents.Document.FromXmlString(ds.GetValue("select dbo.fnUpdateDocumentInformation(@xml)", _
                                                                                                                                    ds.GetNewParameter("@xml", iDoc.ToXmlString)).ToString)
                            If iDoc.DestFile <> duDoc.DestFile Then
                                If System.IO.File.Exists(iDoc.DestFile) Then
                                    Try
                                        ' UpdateDocument runs only if the move succeeded, so a
                                        ' failed move is logged without that save.
                                        System.IO.File.Move(iDoc.DestFile, duDoc.DestFile)
                                        FMDocuments.UpdateDocument(ds, duDoc, 0)
                                    Catch ex As Exception
                                        logger.Error("Fehler beim Umbenennen der Datei. """ & iDoc.DestFile & """", ex)
                                    End Try
                                Else
                                    ' A missing source file is only warned about, and
                                    ' UpdateDocument is not called.
                                    logger.Warn("Datei nicht vorhanden. """ & iDoc.DestFile & """")
                                End If

                            End If

                        End If
                    Catch ex As Exception
                        logger.Error(ex.ToString, ex)
                    End Try
                Next

            Catch ex As Exception
                If Not WfAc Is Nothing Then
                    ' An error event is raised only when a workflow activity could be found in the
                    ' context.
                    TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateErrorEvent(ds, ex, WfAc.EventSenderId, WfAc.Bereich, WfAc.SubBereich)
                End If
                Return ActivityExecutionStatus.Faulting
            End Try
        End If

        ' Also reached when no DefaultConfigurationService is available, in which case nothing is
        ' processed.
        Return ActivityExecutionStatus.Closed
    End Function

End Class

' Copies documents assigned to a maintain instance onto an Auftrag as a workflow activity. Execute
' gets the "FM" data source from DefaultConfigurationService. When AuftragsID is empty, it
' resolves it from the maintain instance and derives AuftragsNummer from it. It then loads each
' document assigned to the maintain instance and inserts a copy keyed by that number. Errors
' inside the copy are logged rather than thrown.
Imports System.ComponentModel.Design
Imports System.Workflow.ComponentModel 
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Serialization
Imports System.ComponentModel
Imports System.Workflow.Activities
Imports System.ComponentModel.Design.Serialization
Imports System.CodeDom
Imports TORTERIO.BLL.Documents
Imports TORTERIO.BLL.FMDocuments

<Serializable()> _
Public Class CopyDocumentFromMTToAuftrag 
    Inherits Activity

    ''' <summary>
    ''' NonSerialized keeps the logger out of the persisted activity state. It is obtained again on
    ''' each Execute.
    ''' </summary>
    <NonSerialized()> _
    Friend Log As log4net.ILog

    ''' <summary>
    ''' All three properties default to an empty string, which Execute treats as not set.
    ''' </summary>
    Public Shared MaintainIDProperty As DependencyProperty = DependencyProperty.Register("MaintainID", GetType(System.String), GetType(CopyDocumentFromMTToAuftrag), New PropertyMetadata(""))
    Public Shared AuftragsIDProperty As DependencyProperty = DependencyProperty.Register("AuftragsID", GetType(System.String), GetType(CopyDocumentFromMTToAuftrag), New PropertyMetadata(""))
    Public Shared AuftragsNummerProperty As DependencyProperty = DependencyProperty.Register("AuftragsNummer", GetType(System.String), GetType(CopyDocumentFromMTToAuftrag), New PropertyMetadata(""))

    Public Sub New()
    End Sub

    Public Property MaintainID() As String
        Get
            Return CType(MyBase.GetValue(CopyDocumentFromMTToAuftrag.MaintainIDProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(CopyDocumentFromMTToAuftrag.MaintainIDProperty, value)
        End Set
    End Property

    Public Property AuftragsID() As String
        Get
            Return CType(MyBase.GetValue(CopyDocumentFromMTToAuftrag.AuftragsIDProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(CopyDocumentFromMTToAuftrag.AuftragsIDProperty, value)
        End Set
    End Property

    Public Property AuftragsNummer() As String
        Get
            Return CType(MyBase.GetValue(CopyDocumentFromMTToAuftrag.AuftragsNummerProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(CopyDocumentFromMTToAuftrag.AuftragsNummerProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim cs As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        ' Without the configuration service nothing is copied, and the activity still closes.
        If cs IsNot Nothing Then
            Dim ds As TORTERIO.XMLStructure.TORTERIODataSource = cs.GetOrCreateDatasource("FM")
            Log = log4net.LogManager.GetLogger(GetType(CreateAuftrag))
            Try
                Dim oWorkflow As IBaseWorkflowActivity
                oWorkflow = WorkflowHelper.GetWorkflowFromContext(executionContext)
                If Not oWorkflow Is Nothing Then
                    WorkflowHelper.ReloadEventParam(executionContext)
                    Dim oParams = WorkflowHelper.GetParamFromWorkflow(oWorkflow)
                    Dim tagItem = WorkflowHelper.GetTagDataFromWorkflow(oWorkflow)
                End If

                ' MaintainID must hold an integer. Otherwise CInt throws, and the exception is
                ' caught and logged below.
                Dim drMaintain = DOX.Framework.Core.ModuleLayers.WI.DBLayerWI.SelectMaintainInstance(ds, CInt(MaintainID))
                ' When AuftragsID is empty, the first row returned by GetAssignedAuftrag supplies
                ' it. With no rows it stays empty, AuftragsNummer is not derived, and nothing is
                ' copied.
                If AuftragsID = String.Empty Then
                    Dim dtAuftrag = TORTERIO.BLL.FMAuftragsverwaltung.GetAssignedAuftrag(ds, CInt(MaintainID))
                    If Not dtAuftrag Is Nothing AndAlso dtAuftrag.Rows.Count > 0 Then
                        AuftragsID = dtAuftrag.Rows(0).Item("AuftragID")
                    End If
                End If
                If AuftragsID <> String.Empty Then
                    AuftragsNummer = TORTERIO.BLL.FMAuftragsverwaltung.GetAuftragsNummerFromID(ds, CInt(AuftragsID)).ToString()
                End If

                If AuftragsNummer <> String.Empty Then
                    ' Selects the documents linked through the maintain row's ASSIGN_UID, which is
                    ' wrapped in single quotes to form a literal for the filter.
                    Dim dtDoc = DOX.Framework.Core.DataDocuments.SelectDocuments(ds, drMaintain("INS_HID"), -1, -1, String.Empty, "DOX_WI_MT_ASSIGN_ID_PIDXUID", "'" & drMaintain("ASSIGN_UID").ToString & "'")

                    ' Guards against the same document id appearing in several rows, so each
                    ' document is handled once.
                    Dim processedDocs As New List(Of Integer)
                    For Each drDoc As DataRow In dtDoc.Rows
                        If processedDocs.Contains(CInt(drDoc.Item("id"))) = False Then
                            processedDocs.Add(CInt(drDoc.Item("id")))

                            Dim objDoc = TORTERIO.BLL.Documents.DocumentHelper.LoadDocument(CInt(drDoc.Item("ID")), ds)
                            ' Only documents whose Schlagwoerter contain "Auftragsdokument;" are
                            ' copied.
                            If objDoc.Schlagwoerter.Contains("Auftragsdokument;") Then
                                ' The loaded object is changed in place before insertion: Id
                                ' becomes 0 and Key becomes AuftragsNummer, with fixed values for
                                ' Category, Word and KeyType.
                                objDoc.Id = 0
                                objDoc.Category = 2001
                                objDoc.Word = 1
                                objDoc.Key = AuftragsNummer
                                objDoc.KeyType = 0
                                ' The "Emailanhang;" marker is appended only when missing, so it
                                ' is not duplicated.
                                If objDoc.Schlagwoerter.Contains("Emailanhang;") = False Then
                                    objDoc.Schlagwoerter += "Emailanhang;"
                                End If
                                ' Only documents with DataType 20 are inserted. For them, the
                                ' existing destination file becomes the source of the copy.
                                If objDoc.DataType = 20 Then
                                    objDoc.SourceFile = objDoc.DestFile
                                    TORTERIO.BLL.FMDocuments.InsertDocument(ds, objDoc, 0, Nothing)
                                End If
                            End If
                        End If
                    Next
                End If

            Catch ex As Exception
                Me.Log.Error("Fehler beim Kopieren der Dokumente.", ex)
            End Try
        End If

        Return ActivityExecutionStatus.Closed
    End Function
End Class

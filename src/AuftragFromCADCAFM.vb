' A workflow activity that turns one ticket into a tree of orders copied from a template order.
' Execute loads the ticket named by TicketID through LoadTicket, which flattens the XML in its
' Ticket column into ordinary columns. In one transaction, CopyFromTemplate then copies the order
' named by TemplateID and, recursively, each order whose ParentID points at a copied source order,
' hanging every copy under the new parent's copy. On success the ticket is linked to the new top
' order and locked. On any exception the transaction is rolled back and the ticket is saved again
' with an error status.
Imports System.Workflow.ComponentModel
Imports log4net
Imports TORTERIO.XMLStructure
Imports System.Xml.Linq
Imports TORTERIO.BLL
Imports DOX.Framework.Core
Imports TORTERIO.FM.BLL
Imports System.Data.SqlClient
Imports System.ComponentModel.Design

<Serializable()> _
Public Class AuftragFromCADCAFM
    Inherits Activity
    ''' <summary>
    ''' Not serialized with the activity, so Execute assigns it again before any use.
    ''' </summary>
    <NonSerialized()> _
    Friend Log As ILog

    ''' <summary>
    ''' These dependency properties hold the values behind TemplateID and TicketID; the CLR
    ''' properties below only read and write these slots.
    ''' </summary>
    Public Shared TemplateIDProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("TemplateID", GetType(Integer), GetType(AuftragFromCADCAFM))
    Public Shared TicketIDProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("TicketID", GetType(String), GetType(AuftragFromCADCAFM))

    Public Property TemplateID() As Integer
        Get
            Return CInt(Me.GetValue(AuftragFromCADCAFM.TemplateIDProperty))
        End Get
        Set(ByVal value As Integer)
            Me.SetValue(AuftragFromCADCAFM.TemplateIDProperty, value)
        End Set
    End Property
    Public Property TicketID() As String
        Get
            ' Stored as text, but LoadTicket converts it with CInt, so it must hold integer text.
            Return CStr(Me.GetValue(AuftragFromCADCAFM.TicketIDProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(AuftragFromCADCAFM.TicketIDProperty, value)
        End Set
    End Property


    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        ' Without this service registered, the activity closes and changes nothing.
        Dim cfg As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If Not cfg Is Nothing Then
            Dim ds As TORTERIODataSource = cfg.GetOrCreateDatasource("FM")
            Log = LogManager.GetLogger(GetType(AuftragFromCADCAFM))
            ' Nothing comes back when the ticket is not found exactly once or already has an
            ' order, and then nothing is written.
            Dim ticket As DataRow = LoadTicket(ds)
            If Not ticket Is Nothing Then
                Try
                    ds.BeginTransaction()
                    ' CopyFromTemplate recognises the top of the tree by AuftragID equal to
                    ' TemplateID; ParentID 0 leaves the number request for the top copy unscoped.
                    Dim ATID As Integer = CopyFromTemplate(ds, Me.TemplateID, ticket, 0)
                    ticket("Status") = "Auftrag erstellt"
                    ticket("AT_ID") = ATID
                    ticket("Editable") = False
                    ' The ticket is saved inside the same transaction as the copies, so both are
                    ' kept or neither.
                    FMTicketLayer.SaveTicket(ds, ticket, 0)
                    ds.CommitTransaction()
                Catch ex As Exception
                    ds.RollbackTransaction()
                    Log.Error(ex.ToString, ex)
                    ' RejectChanges reverts the row to the values accepted in LoadTicket, dropping
                    ' the AT_ID link set above; this save runs after the rollback, outside any
                    ' transaction.
                    ticket.RejectChanges()
                    ticket("Status") = "!!!Fehler!!!"
                    ticket("Editable") = False
                    FMTicketLayer.SaveTicket(ds, ticket, 0)
                End Try
            End If
        End If
        ' Closed is returned on every path, errors included.
        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' Loads order AuftragID, rewrites its fields, saves it with an empty ID and recurses into its
    ''' children. Example: template 5 with children 6 and 7, and 8 under 6, gives 5 → 100, 6 → 101
    ''' (parent 100), 8 → 102 (parent 101), 7 → 103 (parent 100). It returns the ID from the save.
    ''' </summary>
    Private Function CopyFromTemplate(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal AuftragID As Integer, ByVal Ticket As DataRow, ByVal ParentID As Integer) As Integer
        Dim AT As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(ds, AuftragID)
        ' Only the top copy takes subject, description and begin date from the ticket; child
        ' copies instead get the new parent.
        If AuftragID = TemplateID Then
            ' für den Auftrag selbst
            If Ticket.Table.Columns.Contains("betreff") Then AT("Kurztitel") = Ticket("betreff").ToString
            If Ticket.Table.Columns.Contains("beschr") Then AT("Bemerkung") = Ticket("beschr").ToString
            AT("Beginndatum") = Now
        Else
            AT("ParentID") = ParentID
        End If
        ' A non-positive ParentID is passed as 0, so the top copy gets its number without a
        ' parent.
        Dim NewAuftragNr As String = FMAuftragsverwaltung.NextAuftragsNr(ds, If(ParentID > 0, ParentID, 0))
        AT("Auftragsnummer") = NewAuftragNr
        AT("ID") = System.DBNull.Value
        AT("StatusNum") = 10
        ' When oekurz is missing or empty, the template's Dienststelle is kept.
        If Ticket.Table.Columns.Contains("oekurz") AndAlso Not Ticket("oekurz").ToString = String.Empty Then
            AT("Dienststelle") = If(Not Ticket("oekurz").ToString = String.Empty, Ticket("oekurz").ToString, String.Empty)
        End If
        ' Falls back from raum to ObjID to LiegID to empty; e.g. raum and ObjID empty, LiegID "L1"
        ' gives "L1". ObjID and LiegID are read without a column check, so the ticket must have
        ' both.
        AT("Standort") = If(Ticket.Table.Columns.Contains("raum") AndAlso Not Ticket("raum").ToString = String.Empty, Ticket("raum").ToString, If(Not Ticket("ObjID").ToString = String.Empty, Ticket("ObjID").ToString, If(Not Ticket("LiegID").ToString = String.Empty, Ticket("LiegID").ToString, String.Empty)))
        AT("Auftraggeber") = FMCommon.GetPNRbyUID(ds, CInt(Ticket("CRUID")))
        AT("Bearbeiter") = "ND"
        Dim NewAuftragID As Integer = FMAuftragsverwaltung.SaveAuftragIgnorePM(ds, AT.Row, 0)
        If AuftragID = TemplateID Then
            ' The property service is set up only if not yet initialised, before documents are
            ' attached.
            If Not PropertyService.Initialized Then
                PropertyService.InitializeService(AppDomain.CurrentDomain.BaseDirectory, AppDomain.CurrentDomain.BaseDirectory, "RKVView")
                PropertyService.Load()
            End If
            ' The ticket's documents go only to the top copy.
            FMTicketLayer.AddDocsToAuftrag(ds, CInt(Ticket("ID")), NewAuftragID)
        End If
        ' Children are looked up by the source order's ID, so the recursion walks the template
        ' tree, not the new copies.
        Dim dt As DataTable = ds.RunQuery("SELECT ID FROM ATV_Auftrag WHERE ParentID = " & AuftragID)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                CopyFromTemplate(ds, CInt(dr("ID")), Ticket, NewAuftragID)
            Next
        End If
        Return NewAuftragID
    End Function

    ''' <summary>
    ''' Builds a detached one-row table from the ticket: all columns except Ticket, plus one column
    ''' per child element of the Ticket XML.
    ''' </summary>
    Private Function LoadTicket(ByVal ds As TORTERIODataSource) As DataRow
        Dim ret As New DataTable

        Dim tickets As DataTable = FMTicketLayer.GetTicketsQuery(ds, Guid.Empty, Nothing, Nothing, CInt(Me.TicketID))
        If tickets.Rows.Count = 1 Then
            Dim ticket As DataRow = tickets.Rows(0)
            ' Temp Table Columns kopieren Ausser Ticket
            Dim NewCols As New List(Of String)
            For Each dc As DataColumn In tickets.Columns
                If Not dc.ColumnName = "Ticket" Then
                    ret.Columns.Add(dc.ColumnName, dc.DataType)
                    NewCols.Add(dc.ColumnName)
                End If
            Next
            ' Ticket Spalten einfügen
            Dim elemTicket As XElement = XElement.Parse(CStr(ticket("Ticket")))
            For Each elem As XElement In elemTicket.Elements
                ' An XML element whose name matches an existing column is skipped, so the database
                ' value wins.
                If Not ret.Columns.Contains(elem.Name.LocalName) Then
                    ret.Columns.Add(elem.Name.LocalName)
                End If
            Next
            ' Daten lesen
            If IsDBNull(ticket("AT_ID")) OrElse ticket("AT_ID") = 0 Then
                Dim NewDR As DataRow = ret.NewRow
                elemTicket = XElement.Parse(CStr(ticket("Ticket")))
                For Each DC As DataColumn In ret.Columns
                    If NewCols.Contains(DC.ColumnName) Then
                        NewDR(DC.ColumnName) = ticket(DC.ColumnName)
                    Else
                        ' A column with no matching XML element gets an empty string.
                        NewDR(DC.ColumnName) = If(Not elemTicket.Element(DC.ColumnName) Is Nothing, elemTicket.Element(DC.ColumnName).Value, String.Empty)
                    End If
                Next
                ret.Rows.Add(NewDR)
            End If
            ' Makes the loaded values the original version that RejectChanges in Execute returns
            ' to.
            ret.AcceptChanges()
            Return If(ret.Rows.Count > 0, ret.Rows(0), Nothing)
        Else
            Return Nothing
        End If
    End Function

End Class

Imports System.Workflow.ComponentModel
Imports System.ComponentModel.Design
Imports System.Data.Common
Imports DOX.Framework.Core
Imports TORTERIO.XMLStructure
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.BLL
Imports System.Text.RegularExpressions

<Serializable()> _
Public Class WatchIncomingAufragMails
Inherits Activity

#Region "Properties"
	''' <summary>
	''' Compared for exact equality with a mail's CC field; only mails whose CC equals this text
	''' (default "auftrag") become orders.
	''' </summary>
	Public Shared ToMailProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("ToMail", GetType(String), GetType(WatchIncomingAufragMails), New PropertyMetadata("auftrag"))
	Public Property ToMail() As String
		Get
			Return GetValue(ToMailProperty)
		End Get
		Set(ByVal value As String)
			SetValue(ToMailProperty, value)
		End Set
	End Property

	''' <summary>
	''' Default 1; written as given into the order's "bereich" column, as StatusNum is into
	''' "statusnum".
	''' </summary>
	Public Shared ATVBereichProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("ATVBereich", GetType(Integer), GetType(WatchIncomingAufragMails), New PropertyMetadata(1))
	Public Property ATVBereich() As Integer
		Get
			Return GetValue(ATVBereichProperty)
		End Get
		Set(ByVal value As Integer)
			SetValue(ATVBereichProperty, value)
		End Set
	End Property

	Public Shared StatusNumProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("StatusNum", GetType(Integer), GetType(WatchIncomingAufragMails), New PropertyMetadata(1))
	Public Property StatusNum() As Integer
		Get
			Return GetValue(StatusNumProperty)
		End Get
		Set(ByVal value As Integer)
			SetValue(StatusNumProperty, value)
		End Set
	End Property
#End Region

#Region "Class members"
	''' <summary>
	''' Data source shared by Execute and the helper methods; Execute sets it before any helper
	''' runs, so the helpers depend on Execute having run.
	''' </summary>
	Private ds As TORTERIODataSource
#End Region

#Region "Methods"

	Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

		Dim oConfig = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

		If oConfig Is Nothing = False Then

			ds = oConfig.GetOrCreateDatasource("FM")

			' Reads every inbox mail that has no row in the handled table yet; marking a mail
			' handled is what keeps it out of later runs.
			Dim dt As DataTable = ds.RunQuery("select * from T_pm_email_inbox where id not in (select email_id from T_PM_EMAIL_INBOX_HANDLED)")

			For Each row In dt.Rows
				Dim emailId = row("id")
				Dim subject As String = row("subject").ToString()
				Dim sender As String = row("from").ToString()
				Dim empfaenger As String = row("to").ToString()
				Dim cc As String = row("cc").ToString()
				Dim bodytext As String = row("bodyplaintext").ToString()
				Dim received = CDate(row("received"))

				Dim body = row("body")

				' Mails with any other CC are left unhandled, so they stay in this inbox query for
				' later runs and for the comment watcher, which reads the same table.
				If cc = ToMail Then
					' Dies ist ein Auftrag, der erzeugt werden soll.
					' Daten sammeln und Auftrag erzeugen

					ds.BeginTransaction()
					' The order insert and the handled marker commit together: on any error both
					' are rolled back, the error is logged and the mail is read again on the next
					' run.
					Try
						SaveAuftrag(subject, sender, empfaenger, bodytext)
						SetMailHandled(emailId)

						ds.CommitTransaction()
					Catch ex As Exception
						ds.RollbackTransaction()
						LogHandler.LogError(Me.GetType(), String.Format("Fehler beim Erstellen eines Auftrags aus Email (mailid: {0})", emailId), ex)
					End Try
				End If
			Next

		End If

		Return ActivityExecutionStatus.Closed

	End Function

	Private Sub SaveAuftrag(ByVal titel As String,
	 ByVal erstellerMail As String,
	 ByVal durchführendeMails As String,
	 ByVal beschreibung As String)

		Dim mgr As New BLL.InsertUpateManager(ds, "atv_auftrag")
		Dim nextAnr = BLL.FMAuftragsverwaltung.NextAuftragsNr(ds)
		' The "to" field is split on ";" and each address mapped to a PNR, e.g. two addresses give
		' "p1;p2" after the join; Select is lazy, so these lookups run inside String.Join.
		Dim ausfuehrende = durchführendeMails.Split(";"c).Select(AddressOf MailToPNR)
		Dim ersteller As String = MailToPNR(erstellerMail)
		mgr.AddDataParameter("auftragsnummer", nextAnr)
		mgr.AddDataParameter("kurztitel", titel)
		mgr.AddDataParameter("bemerkung", beschreibung)
		mgr.AddDataParameter("ausfuehrende", String.Join(";", ausfuehrende))
		mgr.AddDataParameter("auftraggeber", ersteller)
		mgr.AddDataParameter("bereich", ATVBereich)
		mgr.AddDataParameter("ispos", 0)
		mgr.AddDataParameter("statusnum", StatusNum)
		mgr.AddDataParameter("isprinted", 0)
		mgr.AddDataParameter("issammelauftrag", 0)
		' Creator's user id from the sender address, or 0 when no user is found.
		mgr.AddCRParameters(If(BLL.FMPerson.GetUIDFromEMail(ds, erstellerMail), 0))
		mgr.PerformInsert()

	End Sub

	''' <summary>
	''' Records the mail id with the database server's current time; once committed, the mail no
	''' longer appears in Execute's inbox query.
	''' </summary>
	Private Sub SetMailHandled(ByVal mailid As Integer)
		Dim query = "insert into T_PM_EMAIL_INBOX_HANDLED (email_id, handled_date) values (@mailid, getdate())"
		Dim params As DbParameter() = New DbParameter() {ds.GetNewParameter("mailid", mailid)}
		ds.RunQuery(query, params)
	End Sub

	Private Function MailToPNR(ByVal mail As String) As String
		Return BLL.FMPerson.GetPNRFromMail(ds, mail)
	End Function

	Private Function GetTagContent(ByVal tag As String, ByVal str As String) As String
		' Lazy match of the text between "{{tag//" and "//}}", across line breaks; e.g. tag "x" on
		' "{{x//abc//}}" gives "abc". Only the first occurrence is returned, and no match gives an
		' empty string.
		Dim m As Match = Regex.Match(str, "(?<={{" & tag & "\/\/).+?(?=\/\/}})", RegexOptions.Singleline)
		If Not m.Success Then
			Return ""
		End If

		Return m.Value
	End Function

#End Region

End Class

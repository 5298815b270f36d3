Imports System.Workflow.ComponentModel
Imports System.ComponentModel.Design
Imports System.Data.Common
Imports DOX.Framework.Core
Imports TORTERIO.XMLStructure
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.BLL
Imports System.Text.RegularExpressions
Imports System.Web

<Serializable()> _
Public Class WatchIncomingMangelEmailComments
Inherits Activity

#Region "Properties"
	''' <summary>
	''' User id given to comments whose sender address matches no user; default 2. GetComment also
	''' compares against it to detect anonymous comments.
	''' </summary>
	Public Shared AnonymerUserIDProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("AnonymerUserID", GetType(Integer), GetType(WatchIncomingMangelEmailComments), New PropertyMetadata(2))
	Public Property AnonymerUserID() As Integer
		Get
			Return GetValue(AnonymerUserIDProperty)
		End Get
		Set(ByVal value As Integer)
			SetValue(AnonymerUserIDProperty, value)
		End Set
	End Property
#End Region

#Region "Class members"
	Private ds As TORTERIODataSource
#End Region

#Region "Methods"

	Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

		Dim oConfig = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

		If oConfig Is Nothing = False Then

			ds = oConfig.GetOrCreateDatasource("FM")

			' Reads every inbox mail not yet marked handled; the order watcher runs the same query
			' on the same table.
			Dim dt As DataTable = ds.RunQuery("select * from T_pm_email_inbox where id not in (select email_id from T_PM_EMAIL_INBOX_HANDLED)")

			For Each row In dt.Rows
				Dim emailId = row("id")

				' One transaction per mail: the comment and the handled marker commit together, so
				' a failure rolls both back and the mail is read again next run.
				ds.BeginTransaction()

				Try
					Dim subject As String = row("subject").ToString()
					Dim sender As String = row("from").ToString()
					Dim empfaenger As String = row("to").ToString()
					Dim cc As String = row("cc").ToString()
					Dim bodytext As String = row("bodyplaintext").ToString()
					Dim received = CDate(row("received"))

					Dim body = row("body")

					Dim assign As String = GetAssign(body.ToString())

					' Mails without a decodable ident are rolled back and not marked handled, so
					' they are read again on every run.
					If assign Is Nothing Then
						LogHandler.LogInfo(Me.GetType(), String.Format("Habe Mail mit ID: {0} erhalten, hat aber keinen validen Identcode", emailId))
						ds.RollbackTransaction()
						Continue For
					End If

					Dim comment = GetComment(emailId, sender, subject, bodytext, received)
					comment.AssignKey = assign

					BLL.Documents.Comments.SaveComment(ds, comment)

					SetMailHandled(emailId)

					ds.CommitTransaction()
				Catch ex As Exception
					ds.RollbackTransaction()
					LogHandler.LogError(Me.GetType(), String.Format("Fehler beim Bearbeiten der Kommentarantwort (mailid: {0})", emailId), ex)
				End Try
			Next

		End If

		Return ActivityExecutionStatus.Closed

	End Function

	Private Function GetComment(ByVal mailid As Integer, ByVal sender As String, ByVal subject As String, ByVal body As String, ByVal received As Date) As Documents.Comment
		' Falls back to AnonymerUserID when the sender address yields no user id.
		Dim userid = If(FMPerson.GetUIDFromEMail(ds, sender), AnonymerUserID)

		Dim comment As New Documents.Comment With {
			.UserID = userid
		}

		Dim message As String = GetCommentMessage(body)

		' The test compares ids, so a user whose real id equals AnonymerUserID is treated as
		' anonymous too; such messages get a leading ">> Von <sender>:" line so the sender stays
		' visible.
		If comment.UserID = AnonymerUserID Then
			message = String.Format(">> Von {0}:{1}", sender, vbNewLine) & message
		End If

		comment.Message = message
		comment.DatePosted = received
		comment.AssignType = Documents.DocumentAssignType.ToFlow
		comment.Attachment = GetAttachment(mailid)
		' GetAttachment never returns Nothing, so these assignments always have an object; the
		' mail id and sender are stored on it.
		comment.Attachment.ContextID = mailid
		comment.Attachment.Label = sender

		Return comment
	End Function

	Private Function GetAssign(ByVal body As String) As String
		Dim ident As String = System.Web.HttpUtility.HtmlDecode(GetTagContent("ident", body))

		' The ident is Base64 text turned into binary by a database function, then decrypted with
		' a passphrase on the server and read back as text.
		Dim query = "select convert(nvarchar(max),DECRYPTBYPASSPHRASE('sec_key', dbo.Base64ToBinary(@ident)))"
		Dim params As DbParameter() = New DbParameter() {ds.GetNewParameter("ident", ident)}
		Dim value = ds.GetValue(query, params).ToString()

		Dim prefix As String = "atv_mangel_comment/"

		' Only decrypted values starting with this prefix are accepted, and the rest becomes the
		' assign key, e.g. the prefix followed by "42" gives "42"; otherwise Nothing marks the
		' ident invalid.
		If value.StartsWith(prefix) Then
			Return value.Substring(prefix.Length)
		End If

		Return Nothing
	End Function

	Private Function GetCommentMessage(ByVal body As String) As String
		' Leading and trailing dashes, then whitespace, are trimmed from the reply tag's content
		' before HTML entities are decoded.
		Return System.Web.HttpUtility.HtmlDecode(GetTagContent("reply", body).Trim("-"c).Trim()) & ""
	End Function

	Private Function GetAttachment(ByVal mailid As Integer) As Documents.Document
		Dim query = "select * from t_pm_email_inbox_attachments where mailid = @mailid"
		Dim params As DbParameter() = New DbParameter() {ds.GetNewParameter("mailid", mailid)}
		Dim dt As DataTable = ds.RunQuery(query, params)

		For Each row As DataRow In dt.Rows

			Dim name As String = CStr(row("name"))

			' Attachments named "image001.jpg" are skipped; the first other attachment is returned
			' and any further ones are ignored.
			If name = "image001.jpg" Then
				Continue For
			End If

			Dim doc As New Documents.Document With {
				.Data = CType(row("data"), Byte()),
				.SourceFile = name
			}
			Return doc
		Next

		' An empty Document when no attachment qualifies, so callers can set its fields without a
		' null check.
		Return New Documents.Document
	End Function

	Private Sub SetMailHandled(ByVal mailid As Integer)
		Dim query = "insert into T_PM_EMAIL_INBOX_HANDLED (email_id, handled_date) values (@mailid, getdate())"
		Dim params As DbParameter() = New DbParameter() {ds.GetNewParameter("mailid", mailid)}
		ds.RunQuery(query, params)
	End Sub

	Private Function GetTagContent(ByVal tag As String, ByVal str As String) As String
		Dim m As Match = Regex.Match(str, "(?<={{" & tag & "\/\/).+?(?=\/\/}})", RegexOptions.Singleline)
		If Not m.Success Then
			Return ""
		End If

		Return m.Value
	End Function

#End Region

End Class

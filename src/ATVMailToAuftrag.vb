' Scans inbox mails for an encrypted ident marker while running as a workflow activity. Execute
' gets the configuration service from the runtime, opens the "FM" data source, loads the mail rows
' and passes each plain-text body to GetIdentNumberFromMail. That method cuts out the text between
' "{{ident//" and "//}}" and decrypts it. Any exception in the loop ends the activity as Faulting,
' and an error event is written first when the workflow context can be resolved.
Imports System
Imports System.Diagnostics
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.Runtime
Imports TORTERIO.XMLStructure
Imports TORTERIO.PM.Runtime.ClientInterface.PMClient
Imports TORTERIO.BLL.Common
Imports TORTERIO.BLL.FMCommon
Imports TORTERIO.BLL.FMPMLayer
Imports system.Text

<Serializable()> _
Public Class ATVMailToAuftrag
    Inherits Activity

    ''' <summary>
    ''' Execute the activity
    ''' </summary>
    ''' <param name="executionContext">The executionContext.</param>
    ''' <returns>Activity ExecutionStatus.Closed.</returns>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        ' get configuration service

        Dim configService As DefaultConfigurationService = _
            CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

        ' Without the configuration service nothing is read and the activity closes normally.
        If Not configService Is Nothing Then
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")

            Dim activity As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

            Try
                Dim dtMails As DataTable = SelectUnhandledInboxMails(ds)
                For Each row As DataRow In dtMails.Rows
                    Dim text As String = row("BodyPlainText").ToString()
                    Dim ident As String = GetIdentNumberFromMail(text)

                Next
            Catch ex As Exception
                If Not activity Is Nothing Then
                    CreateErrorEvent(ds, ex, activity.EventSenderId, activity.Bereich, activity.SubBereich)
                End If
                Return ActivityExecutionStatus.Faulting
            End Try

        End If

        Return ActivityExecutionStatus.Closed

    End Function

    Private Function GetIdentNumberFromMail(ByVal text As String) As String
        ' Tags are searched in a lower-cased copy so that "{{IDENT//" also matches, and the ident
        ' is then cut from the original text at the same positions.
        Dim lower As String = text.ToLower()
        Dim startTag As String = "{{ident//"
        Dim endTag As String = "//}}"

        If lower.Contains(startTag) Then
            Dim start As Integer = lower.IndexOf(startTag)
            Dim [end] As Integer = lower.IndexOf(endTag, start)

            ' If no end tag follows the start tag, IndexOf yields -1 and an empty string is
            ' returned. Example: with start 3 and end 16, and a start tag 9 characters long, 4
            ' characters are cut from position 12.
            If [end] > start Then
                Dim ident As String = text.Substring(start + startTag.Length, [end] - start - startTag.Length).Trim()


                ' The trimmed ident is Base64-decoded, read as ASCII and decrypted. Invalid Base64
                ' throws, which Execute turns into Faulting.
                Return Crypto.AESCrypto.DecryptByPassword(System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(ident)), "<password>", "<salt>")
            End If
        End If

        Return String.Empty
    End Function

End Class

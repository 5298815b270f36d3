' Helpers of the outgoing mail job tests: a minimal SMTP receiver on 127.0.0.1 (a free port) that keeps each
' message it gets (read with MimeKit), and app settings for one test.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

Public Class SmtpSink
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system pick a free port, which Port reads from the started listener.
    ''' </summary>
    Private ReadOnly m_Listener As New TcpListener(IPAddress.Loopback, 0)
    Public ReadOnly Messages As New List(Of MimeKit.MimeMessage)

    Public Sub New()
        m_Listener.Start()
        ' Accepting runs on a background thread, so the sink never keeps the test process alive.
        Call New Thread(AddressOf Accept) With {.IsBackground = True}.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Loops until Dispose stops the listener; AcceptTcpClient then throws SocketException, which
    ''' ends the thread.
    ''' </summary>
    Private Sub Accept()
        Try
            Do
                Dim client As TcpClient = m_Listener.AcceptTcpClient()
                ' Each client gets its own thread, so one open session doesn't block the next.
                Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
            Loop
        Catch ex As SocketException ' stopped
        End Try
    End Sub

    ''' <summary>
    ''' Replies 250 to every command except DATA and QUIT. DATA collects lines up to a lone ".",
    ''' undoes dot-stuffing (a leading ".." becomes "."), then parses the text as one MIME message.
    ''' </summary>
    Private Sub Serve(client As TcpClient)
        Using c As TcpClient = client, r As New StreamReader(c.GetStream()), w As New StreamWriter(c.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
            w.WriteLine("220 sink")
            Dim line As String = r.ReadLine()
            While line IsNot Nothing
                If line.ToUpperInvariant().StartsWith("DATA") Then
                    w.WriteLine("354 end with .")
                    Dim text As New Text.StringBuilder()
                    line = r.ReadLine()
                    While line IsNot Nothing AndAlso line <> "."
                        text.Append(If(line.StartsWith(".."), line.Substring(1), line)).Append(vbCrLf)
                        line = r.ReadLine()
                    End While
                    ' Sessions on different threads may add at the same time.
                    SyncLock Messages
                        Messages.Add(MimeKit.MimeMessage.Load(New MemoryStream(System.Text.Encoding.UTF8.GetBytes(text.ToString()))))
                    End SyncLock
                ElseIf line.ToUpperInvariant().StartsWith("QUIT") Then
                    w.WriteLine("221 bye")
                    Exit While
                End If
                ' After DATA, this is the reply to the message's closing ".".
                w.WriteLine("250 ok")
                line = r.ReadLine()
            End While
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Listener.Stop()
    End Sub
End Class

''' <summary>App settings for one test, put back on Dispose. Mono rebuilds ConfigurationManager.AppSettings
''' from the configuration it holds on each call, so the settings of that configuration are changed.</summary>
Public Class AppSettingsScope
    Implements IDisposable

    Private Shared ReadOnly s_Settings As KeyValueConfigurationCollection = GetSettings()
    Private ReadOnly m_Old As New Dictionary(Of String, String)

    Private Shared Function GetSettings() As KeyValueConfigurationCollection
        ' Reads the non-public configSystem field and its Configuration property. s_Settings is
        ' shared by every scope.
        Dim system As Object = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        Dim config = CType(system.GetType().GetProperty("Configuration", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(system), Configuration)
        Return config.AppSettings.Settings
    End Function

    ''' <summary>Sets the app settings given as name, value, name, value, ...</summary>
    Public Sub New(ParamArray pairs As String())
        For i = 0 To pairs.Length - 1 Step 2
            ' Keeps the earlier value, or Nothing if the setting was absent, so Dispose can remove
            ' it again.
            m_Old(pairs(i)) = s_Settings(pairs(i))?.Value
            Put(pairs(i), pairs(i + 1))
        Next
    End Sub

    Private Shared Sub Put(name As String, value As String)
        ' Removing first makes the name hold only the new value; a Nothing value leaves it
        ' removed.
        s_Settings.Remove(name)
        If value IsNot Nothing Then s_Settings.Add(name, value)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Puts back each remembered value, removing names that had none.
        For Each kv In m_Old
            Put(kv.Key, kv.Value)
        Next
    End Sub
End Class

Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.Runtime
Imports System.Workflow.Activities
Imports System.Workflow.ComponentModel.Serialization
Imports System.IO

Imports log4net
Imports TORTERIO.PM.ClientInterface.Data
Imports TORTERIO.PM.ClientInterface.Extensions
Imports System.Collections.Specialized
Imports System.Net
Imports Renci.SshNet
Imports System.Net.Http
Imports RKVView.BLL
Imports TORTERIO.XMLStructure
Imports TORTERIO.PM.WorkflowRuntime
Imports CsvHelper
Imports Ionic.Zip
Imports MimeKit
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports TORTERIO.PM.ClientInterface
''' <summary>
''' Workflow activity that fetches one file or a whole remote folder into DestinationPath, over FTP,
''' over SFTP or as a plain URL download, and can then unpack the result as a ZIP archive. Execute
''' gets the configuration service, creates the logger and loads workflow data, then hands off to
''' BeginnFileDownload, which picks a branch by UsedProtokoll. The FTP branch first stores a base
''' URL in m_FTPServerMitDownloadPfad. DownloadFile and DownloadVerzeichnis read that field, so it
''' must be set before either of them is called. Progress and errors are reported through LogInfo
''' and LogError, which build up a timestamped run log in MailText.
''' </summary>
<Serializable()> _
Public Class FTPDownloadFiles
    Inherits System.Workflow.ComponentModel.Activity
    ''' <summary>
    ''' Excluded from serialization when the workflow is persisted, so Execute recreates it before
    ''' the first LogInfo call, which dereferences it.
    ''' </summary>
    <NonSerialized()> _
    Friend Log As ILog

    Private m_Param As Object

    Private m_TagData As NameValueCollection = Nothing
    Private m_FTPServerMitDownloadPfad As String = ""

    Public Shared Name_FTPServerProperty As DependencyProperty = DependencyProperty.Register("Name_FTPServer", GetType(String), GetType(FTPDownloadFiles), New PropertyMetadata("localhost"))

    Public Property Name_FTPServer() As String
        Get
            Return CStr(GetValue(Name_FTPServerProperty))
        End Get
        Set
            SetValue(Name_FTPServerProperty, Value)
        End Set
    End Property

    Public Shared FTPUserProperty As DependencyProperty = DependencyProperty.Register("FTPUser", GetType(String), GetType(FTPDownloadFiles), New PropertyMetadata("ftpuser"))

    Public Property FTPUser() As String
        Get
            Return CStr(GetValue(FTPUserProperty))
        End Get
        Set
            SetValue(FTPUserProperty, Value)
        End Set
    End Property

    Public Shared FTPPasswortProperty As DependencyProperty = DependencyProperty.Register("FTPPasswort", GetType(String), GetType(FTPDownloadFiles), New PropertyMetadata("<FTP_PASSWORD>"))

    Public Property FTPPasswort() As String
        Get
            Return CStr(GetValue(FTPPasswortProperty))
        End Get
        Set
            SetValue(FTPPasswortProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Only the SFTP client reads this; FTP URLs carry no port, so FtpWebRequest uses the standard
    ''' FTP port. It is held as a string and converted when passed to SftpClient, so a non-numeric
    ''' value makes the SFTP branch throw.
    ''' </summary>
    Public Shared FTPPortProperty As DependencyProperty = DependencyProperty.Register("FTPPort", GetType(String), GetType(FTPDownloadFiles), New PropertyMetadata("22"))

    Public Property FTPPort() As String
        Get
            Return CStr(GetValue(FTPPortProperty))
        End Get
        Set
            SetValue(FTPPortProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Selects the branch in BeginnFileDownload; a value that matches none of the three branches
    ''' downloads nothing.
    ''' </summary>
    Public Shared UsedProtokollProperty As DependencyProperty = DependencyProperty.Register("UsedProtokoll", GetType(EnumFTPProtokoll), GetType(FTPDownloadFiles), New PropertyMetadata(EnumFTPProtokoll.ftp))

    Public Property UsedProtokoll() As EnumFTPProtokoll
        Get
            Return CType(GetValue(UsedProtokollProperty), EnumFTPProtokoll)
        End Get
        Set
            SetValue(UsedProtokollProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Remote folder relative to the server root. In FTP mode it is part of the base URL; in SFTP
    ''' mode it prefixes the remote file path unless OrdnerDownload is set.
    ''' </summary>
    Public Shared DownloadDirectoryProperty As DependencyProperty = DependencyProperty.Register("DownloadDirectory", GetType(String), GetType(FTPDownloadFiles), New PropertyMetadata(""))

    Public Property DownloadDirectory() As String
        Get
            Return CStr(GetValue(DownloadDirectoryProperty))
        End Get
        Set
            SetValue(DownloadDirectoryProperty, Value)
        End Set
    End Property


    Public Shared ExtractZipFileProperty As DependencyProperty = DependencyProperty.Register("ExtractZipFile", GetType(Boolean), GetType(FTPDownloadFiles), New PropertyMetadata(False))

    Public Property ExtractZipFile() As Boolean
        Get
            Return CBool(GetValue(ExtractZipFileProperty))
        End Get
        Set
            SetValue(ExtractZipFileProperty, Value)
        End Set
    End Property


    ''' <summary>
    ''' An empty string means entries are extracted without a password.
    ''' </summary>
    Public Shared ZipFilePasswortProperty As DependencyProperty = DependencyProperty.Register("ZipFilePasswort", GetType(String), GetType(FTPDownloadFiles), New PropertyMetadata("<ZIP_PASSWORD>"))

    Public Property ZipFilePasswort() As String
        Get
            Return CStr(GetValue(ZipFilePasswortProperty))
        End Get
        Set
            SetValue(ZipFilePasswortProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Empty selects a whole-folder download, which only the FTP branch supports. In DirektDownload
    ''' mode this holds a complete URL, and only its last segment names the local file.
    ''' </summary>
    Public Shared DownloadFilenameProperty As DependencyProperty = DependencyProperty.Register("DownloadFilename", GetType(String), GetType(FTPDownloadFiles), New PropertyMetadata("Test.zip"))

    Public Property DownloadFilename() As String
        Get
            Return CStr(GetValue(DownloadFilenameProperty))
        End Get
        Set
            SetValue(DownloadFilenameProperty, Value)
        End Set
    End Property

    Public Shared DestinationPathProperty As DependencyProperty = DependencyProperty.Register("DestinationPath", GetType(String), GetType(FTPDownloadFiles), New PropertyMetadata("C: \Temp"))

    Public Property DestinationPath() As String
        Get
            Return CStr(GetValue(DestinationPathProperty))
        End Get
        Set
            SetValue(DestinationPathProperty, Value)
        End Set
    End Property
    Public Shared WritePreFTPProperty As DependencyProperty = DependencyProperty.Register("WritePreFTP", GetType(Boolean), GetType(FTPDownloadFiles), New PropertyMetadata(True))

    Public Property WritePreFTP() As Boolean
        Get
            Return CBool(GetValue(WritePreFTPProperty))
        End Get
        Set
            SetValue(WritePreFTPProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' SFTP only; when set, the remote path becomes "/" + this folder + "/" + file name, and
    ''' DownloadDirectory is ignored.
    ''' </summary>
    Public Shared OrdnerDownloadProperty As DependencyProperty = DependencyProperty.Register("OrdnerDownload", GetType(String), GetType(FTPDownloadFiles), New PropertyMetadata(""))

    Public Property OrdnerDownload() As String
        Get
            Return CStr(GetValue(OrdnerDownloadProperty))
        End Get
        Set
            SetValue(OrdnerDownloadProperty, Value)
        End Set
    End Property
    ''' <summary>
    ''' Runs synchronously and always reports Closed, because BeginnFileDownload catches its own
    ''' errors; failures show up only in MailText and the log. Without the configuration service
    ''' nothing is logged or downloaded.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        Dim Service As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If Service IsNot Nothing Then
            Dim ds As TORTERIODataSource = Service.GetOrCreateDatasource("FM")
            ' The logger must exist before the first LogInfo call below.
            Log = LogManager.GetLogger(GetType(DataExport))
            Dim currentWorkflow = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
            ' If the workflow cannot be resolved, param and tag data keep their previous values
            ' and the download still runs.
            If currentWorkflow IsNot Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = WorkflowHelper.GetParamFromWorkflow(currentWorkflow)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(currentWorkflow)
            End If
            LogInfo("Beginn FTPDownload")
            BeginnFileDownload(ds, executionContext)
        End If

        Return ActivityExecutionStatus.Closed
    End Function

    Private Sub BeginnFileDownload(ds As TORTERIODataSource, executionContext As ActivityExecutionContext)
        Try
            If UsedProtokoll = EnumFTPProtokoll.ftp Then
                LogInfo("Eingestelltes Protokoll FTP")
                If DownloadFilename = String.Empty Then
                    m_FTPServerMitDownloadPfad = "ftp://" & Name_FTPServer & "/" & DownloadDirectory
                    LogInfo("Download Verzeichnis von Pfad:" & m_FTPServerMitDownloadPfad)
                    DownloadVerzeichnis()
                    LogInfo("Download Verzeichnis erfolgreich")
                Else
                    LogInfo("Download einzelne Datei :" & DownloadFilename)
                    If DownloadDirectory <> String.Empty Then
                        m_FTPServerMitDownloadPfad = "ftp://" & Name_FTPServer & "/" & DownloadDirectory
                    Else
                        m_FTPServerMitDownloadPfad = "ftp://" & Name_FTPServer
                    End If
                    DownloadFile(DownloadFilename)
                    ' The archive path is rebuilt from DestinationPath and the file name, matching
                    ' where DownloadFile wrote it.
                    If ExtractZipFile = True Then
                        LogInfo("File wird entpackt")
                        Dim zipFile As New FileInfo(DestinationPath & "/" & DownloadFilename)
                        ExtractFile(zipFile)
                        LogInfo("File ist in den Ordner " & zipFile.FullName.ToString & " entpackt worden")
                    End If
                End If
            ElseIf UsedProtokoll = EnumFTPProtokoll.sftp Then
                LogInfo("Eingestelltes Protokoll SFTP")
                If DownloadDirectory <> String.Empty Then
                    If WritePreFTP = True Then
                        m_FTPServerMitDownloadPfad = "ftp://" & Name_FTPServer & "/" & DownloadDirectory
                    Else
                        m_FTPServerMitDownloadPfad = Name_FTPServer & "/" & DownloadDirectory
                    End If

                Else
                    If WritePreFTP = True Then
                        m_FTPServerMitDownloadPfad = "ftp://" & Name_FTPServer
                    Else
                        m_FTPServerMitDownloadPfad = Name_FTPServer
                    End If

                End If
                LogInfo("FTP Server mit Downloadpafad:" & m_FTPServerMitDownloadPfad)
                ' SFTP connects to the bare host; the download directory belongs to the file's path.
                Dim sftp As New Renci.SshNet.SftpClient(Name_FTPServer, FTPPort, FTPUser, FTPPasswort)

                sftp.Connect()
                LogInfo("Speicherort " & DestinationPath)
                LogInfo("DownloadFilename " & DownloadFilename)

                ' FileMode.Create truncates any existing local file before the transfer starts, so
                ' a failed download leaves an empty or partial file behind.
                Using fs As New FileStream(DestinationPath & "/" & DownloadFilename, FileMode.Create)
                    If OrdnerDownload <> String.Empty Then
                        sftp.DownloadFile("/" & OrdnerDownload & "/" & DownloadFilename, fs)
                    Else
                        ' Without OrdnerDownload the remote path is relative, e.g.
                        ' DownloadDirectory "out" gives "out/Test.zip", so it resolves against the
                        ' session's working directory.
                        sftp.DownloadFile(If(DownloadDirectory <> String.Empty, DownloadDirectory & "/", "") & DownloadFilename, fs)
                    End If

                End Using
                LogInfo("Download SFTP erfolgreich " & DownloadFilename)
                ' Unzipping happens only after the Using block has closed the stream, so the
                ' archive on disk is complete and no longer held open.
                If ExtractZipFile = True Then
                    LogInfo("File wird entpackt")
                    Dim zipFile As New FileInfo(DestinationPath & "/" & DownloadFilename)
                    ExtractFile(zipFile)
                    LogInfo("File ist in den Ordner " & zipFile.FullName.ToString & " entpackt worden")
                End If
            ElseIf UsedProtokoll = EnumFTPProtokoll.DirektDownload Then
                LogInfo("Direkter Download von einem File")
                LogInfo("DownloadFilename= " & DownloadFilename)
                LogInfo("Zielpfad=" & DestinationPath)
                Dim targetPath As String = System.IO.Path.Combine(DestinationPath, System.IO.Path.GetFileName(DownloadFilename))
                ' My.Computer.Network.DownloadFile without an overwrite argument throws when the
                ' target already exists, so an old copy is removed first.
                If (System.IO.File.Exists(targetPath)) Then
                    System.IO.File.Delete(targetPath)
                    LogInfo("File ist bereits vorhanden -> wurde gelöscht(" & targetPath & ")")
                End If
                My.Computer.Network.DownloadFile(DownloadFilename, targetPath)
                LogInfo("Download erfolgreich")
                If ExtractZipFile = True Then
                    LogInfo("File wird entpackt")
                    ' Uses "/" instead of Path.Combine, but points to the same file as targetPath.
                    Dim zipFile As New FileInfo(DestinationPath & "/" & System.IO.Path.GetFileName(DownloadFilename))
                    ExtractFile(zipFile)
                    LogInfo("File ist in den Ordner " & zipFile.FullName.ToString & " entpackt worden")
                End If

            End If


        Catch ex As Exception
            ' Any failure in any branch ends here, including connection and port conversion
            ' errors. The message reaches MailText twice, once short and once with the full
            ' exception.
            LogInfo("Fehler " & ex.Message)
            LogError("Fehler beim Datenimport.", ex)
        End Try


    End Sub

    ''' <summary>
    ''' Fetches one file from m_FTPServerMitDownloadPfad into DestinationPath under the same name.
    ''' Errors are caught and logged, not rethrown, so DownloadVerzeichnis moves on to the next
    ''' file.
    ''' </summary>
    Public Sub DownloadFile(ByVal _FileName As String)
        Dim _FileReq As System.Net.FtpWebRequest
        Dim _FileResp As System.Net.FtpWebResponse
        Dim _FileStream As System.IO.Stream = Nothing
        Dim _OutputStream As System.IO.FileStream

        LogInfo("   FileDownload:" & _FileName)
        Try
            Dim _Credentials As New System.Net.NetworkCredential(FTPUser, FTPPasswort)

            _FileReq =
            CType(System.Net.WebRequest.Create(m_FTPServerMitDownloadPfad & "/" & _FileName), System.Net.FtpWebRequest)
            ' This first request only asks for the file size. The value is converted to Int32, so
            ' a size above Int32.MaxValue throws OverflowException and ends in the Catch.
            _FileReq.Method = System.Net.WebRequestMethods.Ftp.GetFileSize
            _FileReq.Credentials = _Credentials
            _FileReq.UsePassive = True
            _FileReq.UseBinary = True
            ' KeepAlive leaves the control connection open for the download request to reuse; that
            ' request turns it off, so the connection closes afterwards.
            _FileReq.KeepAlive = True

            Dim _ContentLength As Int32
            Using _SizeResp As System.Net.WebResponse = _FileReq.GetResponse()
                _ContentLength = CInt(_SizeResp.ContentLength)
            End Using

            ' New Byte(1024) declares the upper bound, so the buffer holds 1025 bytes.
            Dim Buffer() As Byte = New Byte(1024) {} ' {} is used in VB.net to indicate a byte array

            _FileReq =
            CType(System.Net.WebRequest.Create(m_FTPServerMitDownloadPfad & "/" & _FileName), System.Net.FtpWebRequest)
            _FileReq.Method = System.Net.WebRequestMethods.Ftp.DownloadFile
            _FileReq.Credentials = _Credentials
            _FileReq.UsePassive = True
            _FileReq.UseBinary = True
            _FileReq.KeepAlive = False
            _FileResp = CType(_FileReq.GetResponse(), System.Net.FtpWebResponse)
            _FileStream = _FileResp.GetResponseStream()
            ' The trailing "/" makes the prefix check compare whole folder names. With
            ' DestinationPath "C:\Temp", the name "..\x.zip" resolves to "C:\x.zip" and is
            ' rejected, and "..\Temp2\x" cannot pass as being inside "C:\Temp\".
            Dim _BasePath As String = System.IO.Path.GetFullPath(DestinationPath & "/")
            Dim _LocalPath As String = System.IO.Path.GetFullPath(DestinationPath & "/" & _FileName)
            ' The check runs after the response is opened. A rejected name throws IOException,
            ' which the Catch logs, and no local file is created.
            If Not _LocalPath.StartsWith(_BasePath, StringComparison.OrdinalIgnoreCase) Then
                Throw New IOException("Ungültiger Dateiname: " & _FileName)
            End If
            ' FileMode.Create replaces an existing local file of the same name.
            _OutputStream = New System.IO.FileStream(_LocalPath, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
            Dim _ReadCount As Int32
            ' Each pass writes only _ReadCount bytes, since Read can return fewer bytes than the
            ' buffer size.
            Do
                _ReadCount = _FileStream.Read(Buffer, 0, Buffer.Length)
                If _ReadCount = 0 Then 'Read returns 0 if the stream is closed
                    Exit Do
                End If

                _OutputStream.Write(Buffer, 0, _ReadCount)

            Loop
        Catch ex As Exception
            LogError("Fehler beim Dateidownload" & vbCrLf & ex.ToString)
        Finally
            LogInfo("   FileDownload:" & _FileName & "-->erfolgreich")

            ' Each stream is checked before closing because an earlier failure can leave it unset;
            ' the output file is closed first.
            If _outputstream IsNot Nothing Then
                _OutputStream.Close()
            End If
            If _FileStream IsNot Nothing Then
                _FileStream.Close()
            End If
            If _FileResp IsNot Nothing Then
                _FileResp.Close()
            End If

        End Try
    End Sub
    ''' <summary>
    ''' Lists the folder at m_FTPServerMitDownloadPfad and passes each returned name to
    ''' DownloadFile, so every file lands in DestinationPath.
    ''' </summary>
    Public Sub DownloadVerzeichnis()

        Try

            Dim ftpWebRequestLines As FtpWebRequest = CType(WebRequest.Create(m_FTPServerMitDownloadPfad), FtpWebRequest)
            ftpWebRequestLines.Credentials = New NetworkCredential(FTPUser, FTPPasswort)
            ftpWebRequestLines.KeepAlive = True
            ftpWebRequestLines.Method = WebRequestMethods.Ftp.ListDirectory
            ' Clearing Proxy sends the listing request straight to the server instead of through
            ' the default system proxy.
            ftpWebRequestLines.Proxy = Nothing

            Dim sr As StreamReader = New StreamReader(ftpWebRequestLines.GetResponse().GetResponseStream())
            ' Names are split on CRLF with empty entries dropped, so a trailing line break yields
            ' no empty name. A listing that separates names with bare LF would come through as a
            ' single combined name.
            Dim lines() As String = sr.ReadToEnd().Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            For Each line As String In lines

                ' A file that fails is logged inside DownloadFile, and the loop continues with the
                ' next name.
                DownloadFile(line)
            Next
            sr.Close()
        Catch ex As Exception
            LogError("Fehler in der Funktion DownloadVerzeichnis " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Unpacks the archive into a sibling folder named after it, e.g. "C:\Temp\Test.zip" into
    ''' "C:\Temp\Test". Returns DestinationPath as a DirectoryInfo on success and Nothing otherwise;
    ''' callers in this class ignore the result.
    ''' </summary>
    Private Function ExtractFile(File As FileInfo) As DirectoryInfo

        Try

            ' The archive is opened before the extension is checked, so a file that is not a
            ' readable ZIP throws here and goes to the Catch.
            Dim zipFiles = ZipFile.Read(File.FullName)
            LogInfo("FileExtension= " & File.Extension)
            LogInfo("Zip FullName= " & File.FullName)


            ' The comparison is case-sensitive, so ".ZIP" takes the else branch and nothing is
            ' extracted.
            If File.Extension = ".zip" OrElse File.Extension = "zip" Then


                ' Any earlier extraction folder is deleted recursively, so the result holds only
                ' this archive's entries.
                If Directory.Exists(File.Directory.ToString & "/" & Path.GetFileNameWithoutExtension(File.FullName)) Then
                    LogInfo("Verzeichnis vorhanden -> wird gelöscht")
                    Directory.Delete(File.Directory.ToString & "/" & Path.GetFileNameWithoutExtension(File.FullName), True)
                    LogInfo("Verzeichnis gelöscht (" & File.Directory.ToString & "/" & Path.GetFileNameWithoutExtension(File.FullName) & ")")
                End If
                Directory.CreateDirectory(File.Directory.ToString & "/" & Path.GetFileNameWithoutExtension(File.FullName))
                LogInfo("Verzeichnis erstellt (" & File.Directory.ToString & "/" & Path.GetFileNameWithoutExtension(File.FullName) & ")")
                If ZipFilePasswort <> String.Empty Then
                    LogInfo("ZipPasswort gesetzt")
                End If
                ' The trailing "/" makes the prefix test below compare whole folder names.
                Dim zielOrdner As String = Path.GetFullPath(File.Directory.ToString & "/" & Path.GetFileNameWithoutExtension(File.FullName) & "/")
                For Each entry As ZipEntry In zipFiles
                    ' An entry such as "../evil.txt" resolves to "C:\Temp\evil.txt", which does
                    ' not start with "C:\Temp\Test\", so that entry is skipped.
                    Dim zielPfad As String = Path.GetFullPath(Path.Combine(zielOrdner, entry.FileName))
                    If Not zielPfad.StartsWith(zielOrdner, StringComparison.OrdinalIgnoreCase) Then
                        LogInfo("Eintrag wird übersprungen, Pfad liegt außerhalb des Zielordners (" & entry.FileName & ")")
                        Continue For
                    End If


                    If ZipFilePasswort <> String.Empty Then
                        ' Entries keep their relative paths under the extraction folder, and files
                        ' already there are overwritten without prompting.
                        entry.ExtractWithPassword(File.Directory.ToString & "/" & Path.GetFileNameWithoutExtension(File.FullName), ExtractExistingFileAction.OverwriteSilently, ZipFilePasswort)
                    Else
                        entry.Extract(File.Directory.ToString & "/" & Path.GetFileNameWithoutExtension(File.FullName), ExtractExistingFileAction.OverwriteSilently)
                    End If

                Next
                LogInfo("Entpacken erfolgreich")

                Return New DirectoryInfo(DestinationPath)
            Else

                LogInfo("Datei kann nicht entpackt werden, da es sich um kein ZIP-File handelt")


            End If
        Catch ex As Exception
            LogInfo("Fehler beim Entpacken " & ex.Message)
            LogError("Fehler beim Entpacken ", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends a timestamped INFO line to MailText and writes the same text to Log at Debug level.
    ''' MailText starts as Nothing, which VB string concatenation treats as empty.
    ''' </summary>
    Private Sub LogInfo(ByVal s As String)
        MailText &= Now.ToString("yyyy.MM.dd HH:mm:ss") & ", INFO: " & s & vbNewLine
        Log.Debug(Now.ToString("yyyy.MM.dd HH:mm:ss") & ", INFO: " & s & vbNewLine)
    End Sub

    ''' <summary>
    ''' Records to MailText only, with the full exception text appended when one is given; nothing
    ''' is passed to Log.
    ''' </summary>
    Private Sub LogError(ByVal s As String, Optional ex As Exception = Nothing)
        MailText &= Now.ToString("yyyy.MM.dd HH:mm:ss") & ", ERROR: " & s & vbNewLine & If(ex Is Nothing, "", ex.ToString)
    End Sub

    ''' <summary>
    ''' Registered without a default value; LogInfo and LogError only ever append to it, so it holds
    ''' the whole run log.
    ''' </summary>
    Public Shared MailTextProperty As DependencyProperty = DependencyProperty.Register("MailText", GetType(String), GetType(FTPDownloadFiles))

    Public Property MailText() As String
        Get
            Return CStr(GetValue(MailTextProperty))
        End Get
        Set
            SetValue(MailTextProperty, Value)
        End Set
    End Property


End Class

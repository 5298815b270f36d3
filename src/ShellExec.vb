' Runs an external program as a workflow step. It optionally deletes FileToDelete first, then
' starts FileName with Arguments and feeds the lines of FileInput to the program's standard input.
' Standard output is collected through OnStandardOutputDataReceived into m_StandardOutputData,
' which Execute then logs. Exceptions during the run are logged, and the activity still returns
' Closed.
Option Strict On
Imports System.CodeDom
Imports System.ComponentModel
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.Runtime
Imports System.IO

<Serializable()> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class ShellExec
    Inherits Activity

    ''' <summary>
    ''' Each property keeps its value in the activity's dependency property store, read and written
    ''' by the matching property below.
    ''' </summary>
    Public Shared Shadows FileNameProperty As DependencyProperty = DependencyProperty.Register("FileName", GetType(String), GetType(ShellExec))
    Public Shared Shadows ArgumentsProperty As DependencyProperty = DependencyProperty.Register("Arguments", GetType(String), GetType(ShellExec))
    Public Shared Shadows FileInputProperty As DependencyProperty = DependencyProperty.Register("FileInput", GetType(String), GetType(ShellExec))
    ''' <summary>
    ''' Name passed to Encoding.GetEncoding when reading FileInput; defaults to iso-8859-1.
    ''' </summary>
    Public Shared Shadows FileInputEncodingProperty As DependencyProperty = DependencyProperty.Register("FileInputEncoding", GetType(String), GetType(ShellExec), New PropertyMetadata("iso-8859-1"))
    Public Shared Shadows FileToDeleteProperty As DependencyProperty = DependencyProperty.Register("FileToDelete", GetType(String), GetType(ShellExec))
    ''' <summary>
    ''' Milliseconds passed to WaitForExit. An unset value reads as 0 through CInt, which waits with
    ''' no limit.
    ''' </summary>
    Public Shared Shadows TimeoutProperty As DependencyProperty = DependencyProperty.Register("Timeout", GetType(Integer), GetType(ShellExec))

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub InitializeComponent()
        Me.Name = "ShellExec"
    End Sub

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property FileName() As String
        Get
            Return CStr(MyBase.GetValue(FileNameProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(FileNameProperty, value)
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Arguments() As String
        Get
            Return CStr(MyBase.GetValue(ArgumentsProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(ArgumentsProperty, value)
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property FileInput() As String
        Get
            Return CStr(MyBase.GetValue(FileInputProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(FileInputProperty, value)
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property FileInputEncoding() As String
        Get
            Return CStr(MyBase.GetValue(FileInputEncodingProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(FileInputEncodingProperty, value)
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property FileToDelete() As String
        Get
            Return CStr(MyBase.GetValue(FileToDeleteProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(FileToDeleteProperty, value)
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Timeout() As Integer
        Get
            Return CInt(MyBase.GetValue(TimeoutProperty))
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(TimeoutProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Starts empty and is only appended to, one line per output event.
    ''' </summary>
    Private m_StandardOutputData As String = ""
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim Logger As log4net.ILog = log4net.LogManager.GetLogger((GetType(ShellExec)))
        Try
            ' Deletion happens before the program starts, so the program runs without that file
            ' present.
            If FileToDelete <> String.Empty AndAlso File.Exists(FileToDelete) Then
                File.Delete(FileToDelete)
            End If


            Using process As New Process()
            With process.StartInfo
                .FileName = FileName
                .Arguments = Arguments
                ' Redirecting the standard streams requires UseShellExecute to be False.
                .UseShellExecute = False
                .RedirectStandardOutput = True
                ' True whenever FileInput is non-empty, even if the file is missing. In that case
                ' standard input is closed below with nothing written to it.
                .RedirectStandardInput = (FileInput <> String.Empty)
                .CreateNoWindow = True
                If FileInput <> String.Empty AndAlso File.Exists(FileInput) Then
                    ' The working directory becomes the input file's folder only when that file
                    ' exists.
                    .WorkingDirectory = Path.GetDirectoryName(FileInput)
                End If
            End With
            process.EnableRaisingEvents = True
            AddHandler process.OutputDataReceived, AddressOf OnStandardOutputDataReceived
            If process.Start Then
                ' Starts asynchronous line reading, so output is collected while input is still
                ' being written and during the wait below.
                process.BeginOutputReadLine()
                If FileInput <> String.Empty AndAlso File.Exists(FileInput) Then
                    Dim arr As String() = File.ReadAllLines(FileInput, System.Text.Encoding.GetEncoding(FileInputEncoding))
                    For Each ln As String In arr
                        process.StandardInput.WriteLine(ln)
                    Next
                    ' WriteLine(vbNewLine) sends an empty line followed by a line break after the
                    ' last input line. Standard input is then closed.
                    process.StandardInput.WriteLine(vbNewLine)
                End If
                If process.StartInfo.RedirectStandardInput Then
                    process.StandardInput.Close()
                End If

                ' A positive Timeout bounds the wait. The return value of WaitForExit is not used;
                ' HasExited is tested afterwards instead.
                If Timeout > 0 Then
                    process.WaitForExit(Timeout)
                Else
                    process.WaitForExit()
                End If

                If Not process.HasExited Then
                    ' Close releases this Process object's resources; it does not end the running
                    ' program.
                    process.Close()
                End If
            End If
            End Using
            ' Logged after the Using block, with whatever output events have arrived by then.
            Logger.Info("ShellEx output from " & FileName & " " & Arguments & "." & vbNewLine & m_StandardOutputData)
        Catch ex As Exception
            Logger.Error("Error executing ShellCommand: " & FileName & " " & Arguments, ex)
        End Try

        Return ActivityExecutionStatus.Closed
    End Function

    Private Sub OnStandardOutputDataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        ' At the end of the stream Data is Nothing, which concatenates as an empty string and adds
        ' a trailing blank line.
        m_StandardOutputData += e.Data + vbNewLine
    End Sub

End Class

' Workflow activity that appends Text to a dated text file in the directory named by the LogDir
' application setting. Execute builds the file name from today's date and FileName and sets
' Betreff to a subject line that contains FileName. It creates the directory if needed and appends
' the text. Nothing is written when FileName, Text or the setting is empty, and any exception is
' swallowed, so the activity always closes.
Imports System.IO
Imports System.Workflow.ComponentModel
Imports System.ComponentModel

<Serializable()> _
Public Class Log2File
    Inherits System.Workflow.ComponentModel.Activity

    ''' <summary>
    ''' All three properties default to an empty string, which Execute treats as not set.
    ''' </summary>
    Public Shared FileNameProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("FileName", GetType(System.String), GetType(Log2File), New System.Workflow.ComponentModel.PropertyMetadata(""))
    Public Shared TextProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Text", GetType(System.String), GetType(Log2File), New System.Workflow.ComponentModel.PropertyMetadata(""))
    Public Shared BetreffProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Betreff", GetType(System.String), GetType(Log2File), New System.Workflow.ComponentModel.PropertyMetadata(""))

    Public Property FileName() As System.String
        Get
            Return CType(MyBase.GetValue(Log2File.FileNameProperty), System.String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(Log2File.FileNameProperty, value)
        End Set
    End Property

    Public Property Text() As System.String
        Get
            Return CType(MyBase.GetValue(Log2File.TextProperty), System.String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(Log2File.TextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Betreff is shown read-only in property grids; Execute sets its value from FileName.
    ''' </summary>
    <[ReadOnly](True)> _
    Public Property Betreff() As System.String
        Get
            Return CType(MyBase.GetValue(Log2File.BetreffProperty), System.String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(Log2File.BetreffProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        Try

            Dim m_FilePath As String = WorkflowHelper.GetAppSetting("LogDir", "")

            ' All three values must be non-empty. In VB a Nothing string compares equal to an
            ' empty string, so Nothing also skips the write.
            If FileName <> String.Empty AndAlso Text <> String.Empty AndAlso m_FilePath <> String.Empty Then

                'Workflow-Verzeichnis
                Dim m_FileName As String = Now.ToString("yyyyMMdd") & "_" & FileName & ".txt"
                Betreff = "RKV-View Prozessmanagement (" & FileName & ")"

                'Sicherstellen, dass das Log-Verzeichnis existiert
                If Not Directory.Exists(m_FilePath) Then

                    Directory.CreateDirectory(m_FilePath)

                End If

                ' For FileName "Order" the target is LogDir plus yyyyMMdd_Order.txt, so each day
                ' starts a new file. AppendAllText creates the file if it is missing and adds no
                ' newline.
                File.AppendAllText(Path.Combine(m_FilePath, m_FileName), Text)

            End If

        Catch ex As Exception
        End Try

        Return Workflow.ComponentModel.ActivityExecutionStatus.Closed

    End Function

End Class

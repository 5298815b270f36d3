' Workflow activity that writes its Text to log4net at the severity chosen in LogLevel. Both
' values are dependency properties shown in the designer under the Logging category, so each
' instance can set or bind them. Execute maps each LogLevelEnum value onto the matching ILog
' method and then closes.
Imports System.ComponentModel.Design
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Runtime.Serialization.Formatters.Binary
Imports log4net

<Serializable()> _
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Log
    Inherits System.Workflow.ComponentModel.Activity

    ''' <summary>
    ''' One logger is shared by every Log instance and is obtained from log4net under the Log type,
    ''' so log4net configuration can target it by that type.
    ''' </summary>
    <NonSerialized()> Private Shared m_Log As ILog = LogManager.GetLogger(GetType(Log))

    Public Shared TextProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Text", GetType(System.String), GetType(Log))
    Public Shared LogLevelProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("LogLevel", GetType(Log.LogLevelEnum), GetType(Log))

    'Loglevel Enum
    Enum LogLevelEnum
        ''' <summary>
        ''' Values 0 to 4 follow rising severity, and each value has its own branch in Execute.
        ''' </summary>
        DEBUG = 0
        INFO = 1
        WARN = 2
        [ERROR] = 3
        FATAL = 4
    End Enum

    ''' <summary>
    ''' Runs the designer-style initializer, which sets the default activity name to "ConsoleWrite".
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()
    End Sub


    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub InitializeComponent()
        Me.Name = "ConsoleWrite"
    End Sub


    <System.ComponentModel.Description("Text"), _
    System.ComponentModel.Category("Logging"), _
    System.ComponentModel.DisplayName("Loggingtext"), _
    System.ComponentModel.Browsable(True), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Property Text() As System.String
        Get
            Return CType(MyBase.GetValue(Log.TextProperty), System.String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(Log.TextProperty, value)
        End Set
    End Property


    <System.ComponentModel.Description("LogLevel"), _
    System.ComponentModel.Category("Logging"), _
    System.ComponentModel.DisplayName("Log Level"), _
    System.ComponentModel.Browsable(True), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Property LogLevel() As LogLevelEnum
        Get
            Return CType(MyBase.GetValue(Log.LogLevelProperty), LogLevelEnum)
        End Get
        Set(ByVal value As LogLevelEnum)
            MyBase.SetValue(Log.LogLevelProperty, value)
        End Set
    End Property


    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        'Logging im log4net
        Select Case LogLevel
            ' A value outside 0 to 4 matches no case, so nothing is logged and the activity still
            ' closes.
            Case LogLevelEnum.DEBUG
                ' The message is read through GetValue instead of the Text property, but both
                ' return the same stored value.
                m_Log.Debug(GetValue(Log.TextProperty))
            Case LogLevelEnum.INFO
                m_Log.Info(GetValue(Log.TextProperty))
            Case LogLevelEnum.WARN
                m_Log.Warn(GetValue(Log.TextProperty))
            Case LogLevelEnum.ERROR
                m_Log.Error(GetValue(Log.TextProperty))
            Case LogLevelEnum.FATAL
                m_Log.Fatal(GetValue(Log.TextProperty))
        End Select

        Return ActivityExecutionStatus.Closed

    End Function


End Class

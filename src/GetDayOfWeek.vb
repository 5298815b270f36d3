' Moves a date given as an X14 string to the chosen weekday of the same Monday-to-Sunday week.
' Execute parses FullX14DateIn with FMCommon.FromX14Date and shifts it by the day difference to
' WeekDay. It then writes the result into FullX14DateOut with ToX14Date.
Imports System.Workflow.ComponentModel
Imports log4net
Imports TORTERIO.XMLStructure.Common
Imports System.IO.Directory
Imports System.Data.SqlClient
Imports TORTERIO.BLL

<Serializable()> _
Public Class GetDayOfWeek
    Inherits Activity

    Public Shared FullX14DateInProperty As DependencyProperty = DependencyProperty.Register("FullX14DateIn", GetType(System.String), GetType(GetDayOfWeek), New PropertyMetadata(String.Empty))
    Public Shared FullX14DateOutProperty As DependencyProperty = DependencyProperty.Register("FullX14DateOut", GetType(System.String), GetType(GetDayOfWeek), New PropertyMetadata(String.Empty))
    ''' <summary>
    ''' WeekDay defaults to Monday, so an activity that does not set it returns the Monday of the
    ''' input's week.
    ''' </summary>
    Public Shared WeekDayProperty As DependencyProperty = DependencyProperty.Register("WeekDay", GetType(System.DayOfWeek), GetType(GetDayOfWeek), New PropertyMetadata(System.DayOfWeek.Monday))

    Public Property FullX14DateIn As String
        Get
            Return GetValue(FullX14DateInProperty)
        End Get
        Set(ByVal value As String)
            SetValue(FullX14DateInProperty, value)
        End Set
    End Property

    Public Property FullX14DateOut As String
        Get
            Return GetValue(FullX14DateOutProperty)
        End Get
        Set(ByVal value As String)
            SetValue(FullX14DateOutProperty, value)
        End Set
    End Property

    Public Property WeekDay As DayOfWeek
        Get
            Return CInt(GetValue(WeekDayProperty))
        End Get
        Set(ByVal value As DayOfWeek)
            SetValue(WeekDayProperty, value)
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim _datein As DateTime = BLL.FMCommon.FromX14Date(FullX14DateIn)
        Dim _day As Integer = CInt(_datein.DayOfWeek)
        Dim _wday As Integer = CInt(WeekDay)
        ' DayOfWeek numbers Sunday as 0, and mapping it to 7 makes Sunday the last day of the
        ' week. For example, input Wednesday (3) with WeekDay Sunday gives 7 - 3 = +4 days. Input
        ' Sunday (7) with WeekDay Monday gives 1 - 7 = -6 days.
        If _wday = 0 Then _wday = 7
        If _day = 0 Then _day = 7
        Dim _diff As Integer = _wday - _day
        Dim _dateout As DateTime = _datein.AddDays(_diff)
        FullX14DateOut = BLL.FMCommon.ToX14Date(_dateout)
        Return ActivityExecutionStatus.Closed
    End Function

End Class

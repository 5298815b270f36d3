' Turns an X14 date string into the last day of its month. Execute reads the year from the first
' four characters and the month from the next two. It builds FullX14DateOut from the year, the
' two-digit month, DateTime.DaysInMonth for that month, and "000000".
Imports System.Workflow.ComponentModel
Imports log4net
Imports TORTERIO.XMLStructure.Common
Imports System.IO.Directory
Imports System.Data.SqlClient
Imports TORTERIO.BLL

<Serializable()> _
Public Class GetLastDayOfMonth
    Inherits Activity

    Public Shared FullX14DateInProperty As DependencyProperty = DependencyProperty.Register("FullX14DateIn", GetType(System.String), GetType(GetLastDayOfMonth), New PropertyMetadata(String.Empty))
    Public Shared FullX14DateOutProperty As DependencyProperty = DependencyProperty.Register("FullX14DateOut", GetType(System.String), GetType(GetLastDayOfMonth), New PropertyMetadata(String.Empty))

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

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim intYear As Integer
        Dim intMonth As Integer
        ' Input shorter than six characters makes Substring throw, and a month outside 1 to 12
        ' makes DaysInMonth throw.
        intYear = CInt(FullX14DateIn.Substring(0, 4))
        intMonth = CInt(FullX14DateIn.Substring(4, 2))
        ' For example, "20240215…" gives 2024 and 2, so the result is "202402" & "29" & "000000" =
        ' "20240229000000". The day always has two digits because no month has fewer than 28 days.
        FullX14DateOut = CStr(intYear) & Right("00" & CStr(intMonth), 2) & CStr(System.DateTime.DaysInMonth(intYear, intMonth)) & "000000"
        Return ActivityExecutionStatus.Closed
    End Function

End Class

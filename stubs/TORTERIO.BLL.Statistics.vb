' Stand-in for the host platform's TORTERIO.BLL.Statistics and TORTERIO.BLL.Statistics.Helpers:
' statistics collectors, each marked with the scope it reports on, that count rows of tables
' read through the data source handed in; plus the helpers that find collectors and stamp a
' dataset with its scope and time.
Imports System.Reflection
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.Statistics

    Public Enum StatisticsScope
        Events
        Mails
        Log
    End Enum

    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False)>
    Public Class StatisticScopeAttribute
        Inherits Attribute
        Public ReadOnly Property Scope As StatisticsScope
        Public Sub New(value As StatisticsScope)
            Scope = value
        End Sub
    End Class

    ''' <summary>One counted item, e.g. a table and its number of rows.</summary>
    Public Class StatisticsValue
        Public Property Name As String
        Public Property Value As Long
    End Class

    Public Class StatisticsDataSet
        Public Property Scope As StatisticsScope
        ''' <summary>The headline figure: the sum of Values.</summary>
        Public Property Metric As Long
        Public Property TimeStamp As DateTime
        Public Property Values As New List(Of StatisticsValue)
    End Class

    Public Interface IStatisticsCollector(Of T)
        Property ds As TORTERIODataSource
        Function GetStatistics() As T
    End Interface

    ''' <summary>Reports the row count of each of its tables, and their sum as Metric.</summary>
    Public MustInherit Class RowCountCollector
        Implements IStatisticsCollector(Of StatisticsDataSet)

        Public Property ds As TORTERIODataSource Implements IStatisticsCollector(Of StatisticsDataSet).ds
        Protected MustOverride ReadOnly Property Tables As String()

        Public Function GetStatistics() As StatisticsDataSet Implements IStatisticsCollector(Of StatisticsDataSet).GetStatistics
            Dim result As New StatisticsDataSet()
            For Each table As String In Tables
                result.Values.Add(New StatisticsValue With {.Name = table, .Value = ds.RunQuery("SELECT * FROM " & table).Rows.Count})
            Next
            result.Metric = result.Values.Sum(Function(v) v.Value)
            Return result
        End Function
    End Class

    <StatisticScope(StatisticsScope.Events)>
    Public Class EventStatisticsCollector
        Inherits RowCountCollector
        Protected Overrides ReadOnly Property Tables As String() = {"T_PM_EVENT"}
    End Class

    <StatisticScope(StatisticsScope.Mails)>
    Public Class MailStatisticsCollector
        Inherits RowCountCollector
        Protected Overrides ReadOnly Property Tables As String() = {"T_PM_EMAIL", "T_PM_EMAIL_INBOX", "T_PM_EMAIL_INBOX_HANDLED"}
    End Class

    <StatisticScope(StatisticsScope.Log)>
    Public Class LogStatisticsCollector
        Inherits RowCountCollector
        Protected Overrides ReadOnly Property Tables As String() = {"T_FM_LOG"}
    End Class

End Namespace

Namespace TORTERIO.BLL.Statistics.Helpers

    Public Module StatisticsHelpers

        ''' <summary>One new instance of every collector class, with ds set.</summary>
        Public Function GetStatisticsCollectors(ds As TORTERIODataSource) As IEnumerable(Of IStatisticsCollector(Of StatisticsDataSet))
            Return CollectorTypes().Select(Function(ct) Create(ct, ds)).ToList()
        End Function

        ''' <summary>The collectors whose StatisticScopeAttribute names one of the scopes.</summary>
        Public Function GetStatisticsCollectors(scopes As IEnumerable(Of StatisticsScope), ds As TORTERIODataSource) As IEnumerable(Of IStatisticsCollector(Of StatisticsDataSet))
            Dim wanted As List(Of StatisticsScope) = scopes.ToList()
            Return CollectorTypes().Where(Function(ct)
                                              Dim a = ct.GetCustomAttribute(Of StatisticScopeAttribute)()
                                              Return a IsNot Nothing AndAlso wanted.Contains(a.Scope)
                                          End Function).Select(Function(ct) Create(ct, ds)).ToList()
        End Function

        ''' <summary>Runs the collector and stamps the result with the scope and the current time.</summary>
        Public Function GenerateDataset(Of T As StatisticsDataSet)(collect As Func(Of T), scope As StatisticsScope) As T
            Dim result As T = collect()
            result.Scope = scope
            result.TimeStamp = DateTime.Now
            Return result
        End Function

        Private Function CollectorTypes() As IEnumerable(Of Type)
            Dim target As Type = GetType(IStatisticsCollector(Of StatisticsDataSet))
            Return GetType(StatisticsHelpers).Assembly.GetTypes().Where(
                Function(ct) ct.IsClass AndAlso Not ct.IsAbstract AndAlso target.IsAssignableFrom(ct) AndAlso ct.GetConstructor(Type.EmptyTypes) IsNot Nothing)
        End Function

        Private Function Create(collectorType As Type, ds As TORTERIODataSource) As IStatisticsCollector(Of StatisticsDataSet)
            Dim c = CType(Activator.CreateInstance(collectorType), IStatisticsCollector(Of StatisticsDataSet))
            c.ds = ds
            Return c
        End Function
    End Module

End Namespace

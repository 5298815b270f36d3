' Runs a named stored procedure as a workflow step with up to five named parameters and can hand
' its first result row back to the workflow. Execute takes the "FM" data source from the
' DefaultConfigurationService, applies Timeout, makes sure the workflow has TagData, builds the
' parameter list and then either only executes the procedure or queries it. In query mode the
' first row's columns are copied as strings into ResultCollection, which becomes the workflow's
' TagData when WriteToTagData is set. A binary first cell can also be written to a file.
Imports System
Imports System.CodeDom
Imports System.ComponentModel.Design
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports System.Collections.Specialized
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.IO

Imports TORTERIO.PM.Helpers


''' <summary>
''' Marked Serializable so the activity can be persisted with its workflow instance, while the
''' logger field is left out of that.
''' </summary>
<Serializable()> _
Public Class ExecuteProcedure
    Inherits Activity

    ''' <summary>
    ''' This field is excluded from serialization, so after the activity is deserialized it is
    ''' Nothing until Execute assigns it again.
    ''' </summary>
    <NonSerialized()> Friend Log As log4net.ILog

    ''' <summary>
    ''' Each setting is a dependency property so it can be bound to other workflow values. Each
    ''' ParamN name is paired with the ParamN value of the same number.
    ''' </summary>
    Public Shared ProcedureNameProperty As DependencyProperty = DependencyProperty.Register("ProcedureName", GetType(System.String), GetType(ExecuteProcedure))
    Public Shared Param1NameProperty As DependencyProperty = DependencyProperty.Register("Param1Name", GetType(System.String), GetType(ExecuteProcedure))
    Public Shared Param2NameProperty As DependencyProperty = DependencyProperty.Register("Param2Name", GetType(System.String), GetType(ExecuteProcedure))
    Public Shared Param3NameProperty As DependencyProperty = DependencyProperty.Register("Param3Name", GetType(System.String), GetType(ExecuteProcedure))
    Public Shared Param4NameProperty As DependencyProperty = DependencyProperty.Register("Param4Name", GetType(System.String), GetType(ExecuteProcedure))
    Public Shared Param5NameProperty As DependencyProperty = DependencyProperty.Register("Param5Name", GetType(System.String), GetType(ExecuteProcedure))

    Public Shared Param1ValueProperty As DependencyProperty = DependencyProperty.Register("Param1Value", GetType(System.Object), GetType(ExecuteProcedure))
    Public Shared Param2ValueProperty As DependencyProperty = DependencyProperty.Register("Param2Value", GetType(System.Object), GetType(ExecuteProcedure))
    Public Shared Param3ValueProperty As DependencyProperty = DependencyProperty.Register("Param3Value", GetType(System.Object), GetType(ExecuteProcedure))
    Public Shared Param4ValueProperty As DependencyProperty = DependencyProperty.Register("Param4Value", GetType(System.Object), GetType(ExecuteProcedure))
    Public Shared Param5ValueProperty As DependencyProperty = DependencyProperty.Register("Param5Value", GetType(System.Object), GetType(ExecuteProcedure))
    ''' <summary>
    ''' When False, the procedure is only executed and no result is read. When True, its result
    ''' table feeds ResultCollection and the optional file output.
    ''' </summary>
    Public Shared ExecuteProcedureQueryProperty As DependencyProperty = DependencyProperty.Register("ExecuteProcedureQuery", GetType(System.Boolean), GetType(ExecuteProcedure), New PropertyMetadata(False))

    ''' <summary>
    ''' This receives the first result row as column name to string value. It is replaced by the
    ''' workflow's TagData when WriteToTagData is True and tag data is available.
    ''' </summary>
    Public Shared ResultCollectionProperty As DependencyProperty = DependencyProperty.Register("ResultCollection", GetType(System.Collections.Specialized.NameValueCollection), GetType(ExecuteProcedure))
    ''' <summary>
    ''' Defaults to True, so results go into the workflow's TagData unless this is switched off.
    ''' </summary>
    Public Shared WriteToTagDataProperty As DependencyProperty = DependencyProperty.Register("WriteToTagData", GetType(System.Boolean), GetType(ExecuteProcedure), New PropertyMetadata(True))
    ''' <summary>
    ''' Defaults to 300 and is copied to the data source's TimeOut before the procedure runs.
    ''' </summary>
    Public Shared TimeoutProperty As DependencyProperty = DependencyProperty.Register("Timeout", GetType(System.Int32), GetType(ExecuteProcedure), New PropertyMetadata(300))

    ''' <summary>
    ''' File output needs both this flag and a non-empty full path, and any file already at that
    ''' path is replaced.
    ''' </summary>
    Public Shared WriteBinaryResultToDiskProperty As DependencyProperty = DependencyProperty.Register("WriteBinaryResultToDisk", GetType(System.Boolean), GetType(ExecuteProcedure))
    Public Shared WriteBinaryResultToDiskFullPathProperty As DependencyProperty = DependencyProperty.Register("WriteBinaryResultToDiskFullPath", GetType(System.String), GetType(ExecuteProcedure))

    Public Property ProcedureName As String
        Get
            Return Me.GetValue(ProcedureNameProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(ProcedureNameProperty, value)
        End Set
    End Property


    Public Property Param1Name As String
        Get
            Return Me.GetValue(Param1NameProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Param1NameProperty, value)
        End Set
    End Property

    Public Property Param2Name As String
        Get
            Return Me.GetValue(Param2NameProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Param2NameProperty, value)
        End Set
    End Property

    Public Property Param3Name As String
        Get
            Return Me.GetValue(Param3NameProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Param3NameProperty, value)
        End Set
    End Property

    Public Property Param4Name As String
        Get
            Return Me.GetValue(Param4NameProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Param4NameProperty, value)
        End Set
    End Property

    Public Property Param5Name As String
        Get
            Return Me.GetValue(Param5NameProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(Param5NameProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' The values are typed Object so any bindable type can be passed, and a Nothing value is sent
    ''' as DBNull.Value.
    ''' </summary>
    Public Property Param1Value As Object
        Get
            Return Me.GetValue(Param1ValueProperty)
        End Get
        Set(ByVal value As Object)
            Me.SetValue(Param1ValueProperty, value)
        End Set
    End Property


    Public Property Param2Value As Object
        Get
            Return Me.GetValue(Param2ValueProperty)
        End Get
        Set(ByVal value As Object)
            Me.SetValue(Param2ValueProperty, value)
        End Set
    End Property


    Public Property Param3Value As Object
        Get
            Return Me.GetValue(Param3ValueProperty)
        End Get
        Set(ByVal value As Object)
            Me.SetValue(Param3ValueProperty, value)
        End Set
    End Property

    Public Property Param4Value As Object
        Get
            Return Me.GetValue(Param4ValueProperty)
        End Get
        Set(ByVal value As Object)
            Me.SetValue(Param4ValueProperty, value)
        End Set
    End Property


    Public Property Param5Value As Object
        Get
            Return Me.GetValue(Param5ValueProperty)
        End Get
        Set(ByVal value As Object)
            Me.SetValue(Param5ValueProperty, value)
        End Set
    End Property

    Public Property ExecuteProcedureQuery As Boolean
        Get
            Return Me.GetValue(ExecuteProcedureQueryProperty)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(ExecuteProcedureQueryProperty, value)
        End Set
    End Property

    Public Property ResultCollection As System.Collections.Specialized.NameValueCollection
        Get
            Return Me.GetValue(ResultCollectionProperty)
        End Get
        Set(ByVal value As System.Collections.Specialized.NameValueCollection)
            Me.SetValue(ResultCollectionProperty, value)
        End Set
    End Property

    Public Property WriteToTagData As Boolean
        Get
            Return Me.GetValue(WriteToTagDataProperty)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(WriteToTagDataProperty, value)
        End Set
    End Property

    Public Property WriteBinaryResultToDisk As Boolean
        Get
            Return Me.GetValue(WriteBinaryResultToDiskProperty)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(WriteBinaryResultToDiskProperty, value)
        End Set
    End Property

    Public Property WriteBinaryResultToDiskFullPath As String
        Get
            Return Me.GetValue(WriteBinaryResultToDiskFullPathProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(WriteBinaryResultToDiskFullPathProperty, value)
        End Set
    End Property

    Public Property Timeout As Integer
        Get
            Return Me.GetValue(TimeoutProperty)
        End Get
        Set(ByVal value As Integer)
            Me.SetValue(TimeoutProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))

        ' Without the configuration service nothing is executed, and the activity still closes.
        If Not configService Is Nothing Then
            '' Datasource erzeugen
            Dim ds As XMLStructure.TORTERIODataSource = configService.GetOrCreateDatasource("FM")


            ' This is set before any call on ds, so both the execute and the query calls below use
            ' this timeout.
            ds.TimeOut = Timeout
            ' Log is assigned on each run. As a NonSerialized field it is Nothing after
            ' deserialization, so an earlier assignment cannot be relied on.
            Log = log4net.LogManager.GetLogger(GetType(CreateAuftrag))

            Dim tagData As NameValueCollection = Nothing
            Dim workflow As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            ' This makes sure the workflow has a TagData collection before tag data is read from
            ' it below.
            If workflow.TagData Is Nothing Then
                workflow.TagData = New System.Collections.Specialized.NameValueCollection()
            End If

            If Not workflow Is Nothing Then
                '' Reload Parameter (maybe changed to DB)
                WorkflowHelper.ReloadEventParam(executionContext)
                Dim param As Object = WorkflowHelper.GetParamFromWorkflow(workflow)

                ' tagData stays Nothing when no workflow is found, and then a bound
                ' ResultCollection is left in place later.
                tagData = WorkflowHelper.GetTagDataFromWorkflow(workflow)
            End If


            ' A Nothing name compares equal to String.Empty in VB, so an unset ProcedureName skips
            ' all database work.
            If Me.ProcedureName <> String.Empty Then
                '' Parameter erzeugen
                Dim list As List(Of DbParameter) = New List(Of DbParameter)
                ' Only parameters with a name are added, in the order 1 to 5, so an empty
                ' Param2Name with a set Param3Name simply yields two parameters. A Nothing value
                ' becomes DBNull.Value so the procedure receives NULL.
                If Me.Param1Name <> String.Empty Then
                    list.Add(ds.GetNewParameter(Me.Param1Name, If(Me.Param1Value Is Nothing, DBNull.Value, Me.Param1Value)))
                End If

                If Me.Param2Name <> String.Empty Then
                    list.Add(ds.GetNewParameter(Me.Param2Name, If(Me.Param2Value Is Nothing, DBNull.Value, Me.Param2Value)))
                End If

                If Me.Param3Name <> String.Empty Then
                    list.Add(ds.GetNewParameter(Me.Param3Name, If(Me.Param3Value Is Nothing, DBNull.Value, Me.Param3Value)))
                End If

                If Me.Param4Name <> String.Empty Then
                    list.Add(ds.GetNewParameter(Me.Param4Name, If(Me.Param4Value Is Nothing, DBNull.Value, Me.Param4Value)))
                End If

                If Me.Param5Name <> String.Empty Then
                    list.Add(ds.GetNewParameter(Me.Param5Name, If(Me.Param5Value Is Nothing, DBNull.Value, Me.Param5Value)))
                End If

                ' Prozedur ausführen
                If Me.ExecuteProcedureQuery = False Then
                    ' With no parameters, the overload without a parameter array is used.
                    If list.Count = 0 Then
                        ds.ExcecuteProcedure(Me.ProcedureName)
                    Else
                        ' list.ToArray passes the parameters in the order they were added above.
                        ds.ExcecuteProcedure(Me.ProcedureName, list.ToArray)
                    End If
                Else
                    Dim ret As System.Data.DataTable = Nothing
                    If list.Count = 0 Then
                        ' Query mode returns a DataTable that may be Nothing, and every later use
                        ' checks for that.
                        ret = ds.ExcecuteProcedureQuery(Me.ProcedureName)
                    Else
                        ret = ds.ExcecuteProcedureQuery(Me.ProcedureName, list.ToArray)
                    End If

                    ' With WriteToTagData set and tag data present, results are written straight
                    ' into the workflow's tag data. Otherwise the bound ResultCollection, if any,
                    ' receives them.
                    If WriteToTagData AndAlso Not tagData Is Nothing Then
                        ResultCollection = tagData
                    End If

                    Dim row As DataRow
                    ' Only row 0 is read, and each column overwrites the key of the same name. A
                    ' row with Id 5 and a DBNull Note gives "5" and "", since DBNull.ToString is
                    ' empty. If there is no collection, no table or no rows, nothing is copied.
                    If Not ResultCollection Is Nothing AndAlso Not ret Is Nothing AndAlso ret.Rows.Count > 0 Then
                        row = ret.Rows(0)

                        For Each column As DataColumn In ret.Columns
                            Me.ResultCollection(column.ColumnName) = row(column).ToString()
                        Next

                    End If

                    'binary result wird in eine datei geschrieben
                    If WriteBinaryResultToDisk AndAlso Not WriteBinaryResultToDiskFullPath = String.Empty AndAlso Not ret Is Nothing AndAlso ret.Rows.Count > 0 AndAlso ret.Columns(0).DataType = GetType(Byte()) AndAlso Not ret.Rows(0).IsNull(0) Then

                        ' This is reached only when the first column is Byte(), the first cell is
                        ' not null and a path is set. An existing file at that path is removed
                        ' first.
                        If File.Exists(WriteBinaryResultToDiskFullPath) Then
                            File.Delete(WriteBinaryResultToDiskFullPath)
                        End If

                        ' Only the first cell of the first row is written, after ResultCollection
                        ' has already been filled.
                        File.WriteAllBytes(WriteBinaryResultToDiskFullPath, ret.Rows(0)(0))

                    End If

                End If
            End If
        End If
        ' The activity closes synchronously in every branch. Exceptions from the data source or
        ' file calls are not caught here and propagate to the runtime.
        Return ActivityExecutionStatus.Closed
    End Function

End Class

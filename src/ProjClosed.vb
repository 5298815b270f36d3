Imports TORTERIO.XMLStructure
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports TORTERIO.BLL
''' <summary>
''' The Serializable attribute lets the activity's state, including the values held in its
''' dependency properties, be serialized together with the workflow instance.
''' </summary>
<Serializable()> _
Public Class ProjClosed
    Inherits System.Workflow.ComponentModel.Activity


    ''' <summary>
    ''' The project number is the input for every query in Execute. Its default is an empty string,
    ''' and it is passed on unchanged.
    ''' </summary>
    Public Shared ProjektNrProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("ProjektNr", GetType(System.String), GetType(ProjClosed), New System.Workflow.ComponentModel.PropertyMetadata(""))

    Public Property ProjektNr() As String
        Get
            ' The value comes from the dependency property store, so a binding set in the workflow
            ' designer is honoured on read.
            Return CType(MyBase.GetValue(ProjektNrProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(ProjektNrProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The outputs are the strings "true" and "false", not Booleans. The default "false" remains
    ''' when the connection does not open. ReadOnly only affects the designer's property grid.
    ''' </summary>
    Public Shared BaubeschreibungClosedProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("BaubeschreibungClosed", GetType(System.String), GetType(ProjClosed), New System.Workflow.ComponentModel.PropertyMetadata("false"))

    <System.ComponentModel.ReadOnly(True)> _
    Public Property BaubeschreibungClosed() As String
        Get
            Return CType(MyBase.GetValue(BaubeschreibungClosedProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(BaubeschreibungClosedProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' This holds one combined result, taken from two separate queries in Execute rather than from
    ''' a single lookup.
    ''' </summary>
    Public Shared BezugPlandatenClosedProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("BezugPlandatenClosed", GetType(System.String), GetType(ProjClosed), New System.Workflow.ComponentModel.PropertyMetadata("false"))

    <System.ComponentModel.ReadOnly(True)> _
    Public Property BezugPlandatenClosed() As String
        Get
            Return CType(MyBase.GetValue(BezugPlandatenClosedProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(BezugPlandatenClosedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This is set from a dedicated query that takes only the data source and the project number,
    ''' with no section name.
    ''' </summary>
    Public Shared BestandsplandatenClosedProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("BestandsplandatenClosed", GetType(System.String), GetType(ProjClosed), New System.Workflow.ComponentModel.PropertyMetadata("false"))

    <System.ComponentModel.ReadOnly(True)> _
    Public Property BestandsplandatenClosed() As String
        Get
            Return CType(MyBase.GetValue(BestandsplandatenClosedProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(BestandsplandatenClosedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The work runs synchronously in this one call and writes its results into the three output
    ''' properties. Callers should read them only after the activity has closed.
    ''' </summary>
    Protected Overloads Overrides Function Execute( _
    ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        ' When the service is not registered, GetService returns Nothing and the whole query block
        ' is skipped, so the outputs keep their current values.
        Dim configService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If configService IsNot Nothing Then
            Dim ds As XMLStructure.TORTERIODataSource = configService.GetOrCreateDatasource("FM")
            Try
                ' When the connection does not open, all three outputs keep their previous values.
                If ds.OpenConnection Then
                    ' Lowering the text turns the Boolean text "True" into "true", which keeps the
                    ' output in the same form as the "false" default.
                    Me.BaubeschreibungClosed = FMCommon.ProjClosed(ds, Me.ProjektNr, "bauleiter_vollstaendig").ToString.ToLower
                    ' The lowered string is converted back to Boolean by this assignment. "true"
                    ' and "false" convert regardless of case.
                    Dim tmp1 As Boolean = FMCommon.ProjClosed(ds, Me.ProjektNr, "Bezugsgroessen_vollstaendig").ToString.ToLower
                    ' This value is declared without an explicit type, so its type is inferred
                    ' from the return value of the call.
                    Dim tmp2 = FMCommon.ProjClosed(ds, Me.ProjektNr, "Plandaten_vollstaendig")
                    ' Bezug and Plandaten are reported complete only when both sections are.
                    Me.BezugPlandatenClosed = (tmp1 And tmp2).ToString.ToLower
                    Me.BestandsplandatenClosed = FMCommon.ProjBestandsplandatenClosed(ds, Me.ProjektNr).ToString.ToLower
                End If
            Catch ex As Exception
                ' A failure stops the remaining assignments only. For example, if the third query
                ' throws, BaubeschreibungClosed has already been updated, while the other two
                ' outputs stay unchanged.
                Runtime.ClientInterface.PMClient.CreateErrorEvent(ds, ex, Me.ProjektNr, "Projektmanagement", "TABG")
            End Try
        End If
        ' Closed is returned on every path that reaches this line, including a missing service, a
        ' closed connection or a caught exception. The workflow therefore continues either way.
        Return ActivityExecutionStatus.Closed
    End Function
End Class

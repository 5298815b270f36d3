' A workflow activity that looks up personnel numbers for the item identified by ZuId. Execute
' opens the FM data source and resolves the item's catalogue id. It then fills TerminPNR from
' GetVerwalter for that catalogue and ErinnerungPNR from GetCatVerantwortung for the item. Art
' controls both lookups, since Katalog and all other values pass different arguments to each
' helper.
Imports TORTERIO.BLL
Imports TORTERIO.BLL.PM.Parameters
Imports TORTERIO.PM.CodeActivities.Parameters
Imports TORTERIO.XMLStructure
Imports PMRuntime.ClientInterface
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.Runtime
Imports System.Workflow.Runtime.Hosting
Imports System.ComponentModel

<Serializable()> _
Public Class UwmGetPNR
    Inherits System.Workflow.ComponentModel.Activity


    Public Sub New()
    End Sub

    'Invocation Art (Katalog, Objekt)
    Public Shared ArtProperty As DependencyProperty = DependencyProperty.Register("Art", GetType(UwmArt), GetType(UwmGetPNR), New PropertyMetadata(UwmArt.Katalog))
    Public Property Art() As UwmArt
        Get
            Return CType(GetValue(ArtProperty), UwmArt)
        End Get
        Set(ByVal value As UwmArt)
            SetValue(ArtProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Output, set from GetVerwalter on every run that has a configuration service.
    ''' </summary>
    Public Shared TerminPNRProperty As DependencyProperty = DependencyProperty.Register("TerminPNR", GetType(System.String), GetType(UwmGetPNR), New PropertyMetadata(""))
    <[ReadOnly](True)> _
    Public Property TerminPNR() As String
        Get
            Return CStr(GetValue(TerminPNRProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TerminPNRProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Output, set from GetCatVerantwortung on every run that has a configuration service.
    ''' </summary>
    Public Shared ErinnerungPNRProperty As DependencyProperty = DependencyProperty.Register("ErinnerungPNR", GetType(System.String), GetType(UwmGetPNR), New PropertyMetadata(""))
    <[ReadOnly](True)> _
    Public Property ErinnerungPNR() As String
        Get
            Return CStr(GetValue(ErinnerungPNRProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ErinnerungPNRProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Must hold an integer string, because Execute converts it with CInt, which throws on the
    ''' empty default or on non-numeric text.
    ''' </summary>
    Public Shared ZuIdProperty As DependencyProperty = DependencyProperty.Register("ZuId", GetType(System.String), GetType(UwmGetPNR), New PropertyMetadata(""))
    Public Property ZuId() As String
        Get
            Return CStr(GetValue(ZuIdProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ZuIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Execute never reads or writes this; it is carried only as a bindable property.
    ''' </summary>
    Public Shared ZuIdTextProperty As DependencyProperty = DependencyProperty.Register("ZuIdText", GetType(System.String), GetType(UwmGetPNR), New PropertyMetadata(""))
    Public Property ZuIdText() As String
        Get
            Return CStr(GetValue(ZuIdTextProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ZuIdTextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Without a configuration service both outputs keep their previous values and the activity
    ''' still closes.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim Config As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

        If Not Config Is Nothing Then
            Dim DataSource As TORTERIODataSource = Config.GetOrCreateDatasource("FM")

            ' GetVerwalter needs the catalogue id resolved from the item, while
            ' GetCatVerantwortung below takes the item id directly.
            Dim catID As Integer = FMCommon.GetUmwCatalogID(DataSource, CInt(ZuId))
            ' Katalog passes 2 and every other Art passes 200 as the third argument.
            TerminPNR = FMCommon.GetVerwalter(DataSource, catID, If(Art = UwmArt.Katalog, 2, 200))
            ' The flag is True only for Katalog, so other kinds get the False variant, which the
            ' closing activity uses for an object's own processors.
            ErinnerungPNR = FMCommon.GetCatVerantwortung(DataSource, CInt(ZuId), Art = UwmArt.Katalog)
        End If

        ' Always Closed, because both lookups run synchronously within this single call.
        Return ActivityExecutionStatus.Closed

    End Function

End Class

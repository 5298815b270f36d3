' Looks up project data for one project number and exposes the results as bindable workflow
' properties. ProjektNr is the only input; the other five properties are filled from the FM data
' source when Execute runs. The RKV id taken from the project feeds both the CAFM lookup and the
' Liegenschaft text. The reference leader is read only once a Bauprojektsleiter has been found.
' Each result is written to its dependency property so that later activities can bind to it.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.Activities
Imports System.Workflow.Activities.Rules
Imports System.ComponentModel.Design
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.Interfaces
Imports TORTERIO.Common
Imports TORTERIO.Common.DataSource
Imports TORTERIO.Common.DataSource.SQLDataSource
Imports TORTERIO.BLL
<Serializable()> _
Public Class GetProjInfo
    Inherits Activity

    ''' <summary>
    ''' ProjektNr is registered without metadata, so it stays Nothing until it is bound or set. The
    ''' other five properties default to String.Empty.
    ''' </summary>
    Public Shared Shadows ProjektNrProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("ProjektNr", GetType(String), GetType(GetProjInfo))
    ''' <summary>
    ''' Shadows hides any same-named inherited member; each field is the key under which the
    ''' matching property stores its value on this activity.
    ''' </summary>
    Public Shared Shadows CAFMPNRProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("CAFMPNR", GetType(String), GetType(GetProjInfo), New PropertyMetadata(String.Empty))
    Public Shared Shadows BauprojektsleiterProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Bauprojektsleiter", GetType(String), GetType(GetProjInfo), New PropertyMetadata(String.Empty))
    Public Shared Shadows RefLeiterPNRProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("RefLeiterPNR", GetType(String), GetType(GetProjInfo), New PropertyMetadata(String.Empty))
    Public Shared Shadows ProjektBezeichnungProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("ProjektBezeichnung", GetType(String), GetType(GetProjInfo), New PropertyMetadata(String.Empty))
    Public Shared Shadows LiegBezProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("LiegBez", GetType(String), GetType(GetProjInfo), New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Every property below is a thin wrapper that reads and writes the dependency property store
    ''' instead of a backing field, which is what makes workflow binding to these values work.
    ''' </summary>
    Public Property ProjektNr() As String
        Get
            Return CType(MyBase.GetValue(ProjektNrProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(ProjektNrProperty, value)
        End Set
    End Property

    Public Property CAFMPNR() As String
        Get
            Return CType(MyBase.GetValue(CAFMPNRProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(CAFMPNRProperty, value)
        End Set
    End Property

    Public Property Bauprojektsleiter() As String
        Get
            Return CType(MyBase.GetValue(BauprojektsleiterProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(BauprojektsleiterProperty, value)
        End Set
    End Property

    Public Property RefLeiterPNR() As String
        Get
            Return CType(MyBase.GetValue(RefLeiterPNRProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(RefLeiterPNRProperty, value)
        End Set
    End Property

    Public Property ProjektBezeichnung() As String
        Get
            Return CType(MyBase.GetValue(ProjektBezeichnungProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(ProjektBezeichnungProperty, value)
        End Set
    End Property


    Public Property LiegBez() As String
        Get
            Return CType(MyBase.GetValue(LiegBezProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(LiegBezProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If configService IsNot Nothing Then
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")
            ' In Visual Basic, a string that is Nothing compares equal to String.Empty, so an
            ' unset ProjektNr also skips every lookup. The outputs then keep whatever values they
            ' already held.
            If Me.ProjektNr <> String.Empty Then
                ' The RKV id is computed once and reused for both the CAFM Betreuer and the
                ' Liegenschaft lookup, which keeps those two results tied to the same property
                ' record.
                Dim RKVId As String = FMCommon.GetRKVIdFromProject(ds, Me.ProjektNr)
                Me.CAFMPNR = FMCommon.GetCAFMBetreuerByRKV_ID(ds, RKVId)
                Me.Bauprojektsleiter = FMCommon.GetBauprojektsleiterPNR(ds, ProjektNr)
                ' The reference leader is found through the Bauprojektsleiter's number, so it is
                ' looked up only when one was found. Otherwise RefLeiterPNR is left unchanged
                ' rather than cleared.
                If Me.Bauprojektsleiter <> String.Empty Then
                    Me.RefLeiterPNR = FMCommon.GetRefLeiterPNR(ds, Me.Bauprojektsleiter)
                End If
                ' The two False arguments are passed as they stand; the returned text becomes
                ' LiegBez.
                Me.LiegBez = FMLiegenschaftsLayer.GetLiegDaten(ds, RKVId, False, False)
                Me.ProjektBezeichnung = FMCommon.GetProjektName(ds, ProjektNr)
            End If
        End If

        Return ActivityExecutionStatus.Closed
    End Function
End Class

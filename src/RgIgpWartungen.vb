' Advances the maintenance schedule for the devices checked in one round. The workflow activity
' loads each device HID with its check date for RundgangID, then loads that device's active
' maintenance rows, limited to four fixed inspection definitions. From these it picks one row,
' preferring rows that already have an instance. StartWartung then either closes that instance on
' the check date or inserts a new one, with the next date set to the check date plus one, three or
' five years depending on the definition.
Imports System.Data
Imports System.Workflow.ComponentModel
Imports System.Workflow.Runtime.DesignTime
Imports System.Collections.Generic
Imports System.Workflow.ComponentModel.Serialization
Imports System.Xml.Serialization
Imports System.Windows.Forms.Design
Imports System.Drawing.Design
Imports System.Workflow.ComponentModel.Compiler
Imports log4net
Imports System.ComponentModel.Design
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports DOX.Framework.Core
Imports DOX.Framework.Core.ModuleLayers.WI

<Serializable()> _
Public Class RgIgpWartungen
    Inherits Activity

#Region "Construction"

    <NonSerialized()> _
    Friend Log As ILog

#End Region

#Region "Dependency Properties"

    ''' <summary>
    ''' ID des Rundganges
    ''' </summary>
    Public Shared RundgangIDProperty As DependencyProperty = DependencyProperty.Register("RundgangID", GetType(String), GetType(RgIgpWartungen))

#End Region

#Region "Properties"

    ''' <summary>
    ''' ID des Rundganges
    ''' </summary>
    Public Property RundgangID() As String
        Get
            Return CStr(MyBase.GetValue(RundgangIDProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(RundgangIDProperty, value)
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Needs both the configuration service and the hosting workflow, whose CreateUserId is
    ''' recorded as the user; without either it does nothing. Every call that does not throw returns
    ''' Closed.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        Dim configSvc As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        Dim WorkflowObject As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

        If Not configSvc Is Nothing AndAlso Not WorkflowObject Is Nothing Then
#Region "init datasources"
            Dim ds As TORTERIODataSource = configSvc.GetOrCreateDatasource("FM")


#End Region

            Dim dt As DataTable = LoadGeraete(ds)
            If Not dt Is Nothing Then
                For Each drGerät In dt.Rows
                    ' Devices without matching maintenance rows are skipped.
                    Dim dr As DataTable = LoadWartungen(ds, drGerät("HID"))
                    If Not dr Is Nothing AndAlso dr.Rows.Count > 0 Then
                        ' A single row is used whether or not it has an instance.
                        If dr.Rows.Count = 1 Then

                            StartWartung(ds, dr.Rows(0), WorkflowObject.CreateUserId, drGerät("PRUEF_DAT"))

                        ElseIf dr.Rows.Count > 1 Then

                            'Prüfen ob definierte Wartung
                            Dim drInst As New Dictionary(Of String, DataRow)
                            Dim drDef As New Dictionary(Of String, DataRow)
                            ' Both maps use the lower-cased DEF_UID as key, so Add throws if two
                            ' rows share a definition; drInst keeps only rows whose INS_ID is not
                            ' null.
                            For Each drInstR In dr.Rows
                                drDef.Add(drInstR("DEF_UID").ToString.ToLower, drInstR)
                                If Not IsDBNull(drInstR("INS_ID")) Then
                                    drInst.Add(drInstR("DEF_UID").ToString.ToLower, drInstR)
                                End If
                            Next

                            If drInst.Count = 1 Then
                                StartWartung(ds, drInst.Values.First(), WorkflowObject.CreateUserId, drGerät("PRUEF_DAT"))
                            ElseIf drInst.Count > 1 Then
                                ' Keeps the row with the earliest INS_DATEMT; a later row replaces
                                ' it only when strictly earlier, so ties keep the first one.
                                Dim drTop As DataRow = Nothing
                                For Each drInst1 As DataRow In drInst.Values
                                    If drTop Is Nothing Then
                                        drTop = drInst1
                                    ElseIf drTop("INS_DATEMT") > drInst1("INS_DATEMT") Then
                                        drTop = drInst1
                                    End If
                                Next
                                If Not drTop Is Nothing Then
                                    StartWartung(ds, drTop, WorkflowObject.CreateUserId, drGerät("PRUEF_DAT"))
                                End If
                            ElseIf drInst.Count = 0 Then
                                'Wähle "internes Gerät"
                                If drDef.ContainsKey(FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID.ToString.ToLower) Then
                                    StartWartung(ds, drDef(FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID.ToString.ToLower), WorkflowObject.CreateUserId, drGerät("PRUEF_DAT"))
                                ElseIf drDef.ContainsKey(FixedGUIDs.IGP_Hausgeraet_Pruefung_5Jaehrig_DEFUID.ToString.ToLower) Then
                                    StartWartung(ds, drDef(FixedGUIDs.IGP_Hausgeraet_Pruefung_5Jaehrig_DEFUID.ToString.ToLower), WorkflowObject.CreateUserId, drGerät("PRUEF_DAT"))
                                End If
                            End If

                        End If

                    End If

                Next
            End If


        End If
        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' The interval defaults to 5 years, which also covers the internal-device definition; e.g. a
    ''' check in year N on the 3-year definition gives year N+3, and AddYears moves 29 February to
    ''' 28 February when the target year is not a leap year.
    ''' </summary>
    Private Sub StartWartung(ByVal ds As TORTERIODataSource, ByVal row As DataRow, ByVal userId As Integer, ByVal pruefDat As DateTime)
        Dim intervall As Integer = 5
        Select Case row("DEF_UID").ToString.ToLower
            Case FixedGUIDs.IGP_Hausgeraet_Pruefung_3Jaehrig_DEFUID.ToString.ToLower
                intervall = 3
            Case FixedGUIDs.IGP_Hausgeraet_Pruefung_1Jaehrig_DEFUID.ToString.ToLower
                intervall = 1
        End Select
        If Not IsDBNull(row("INS_ID")) Then

            ' An existing instance is closed, passing the check date and the check date plus the
            ' interval.
            DBLayerWI.CloseMaintainInstance(ds, CInt(row("INS_ID")), True, False, pruefDat, pruefDat.AddYears(intervall), userId)
        Else
            ' A new instance uses pruefDat plus the definition's interval for both later dates.
            DBLayerWI.InsertMaintainInstance(ds, CType(row("ASSIGN_UID"), Guid), row("PIDX_HID").ToString, pruefDat, pruefDat.AddYears(intervall), pruefDat.AddYears(intervall), row("INS_REMINDPNR").ToString, row("INS_REMINDMAIL").ToString, row("COMMENT").ToString, 0, "MAN", CStr(0), userId)
        End If
    End Sub

    ''' <summary>
    ''' Returns the device's rows with PIDX_STATE 10 and an active definition, limited to the four
    ''' inspection definitions that Execute and StartWartung choose from; single quotes in the HID
    ''' are doubled so it stays one SQL literal.
    ''' </summary>
    Private Function LoadWartungen(ByVal ds As TORTERIODataSource, ByVal geraet As String) As DataTable
        Dim query As String = "select ins.* from [TORTERIO_DOX].[MT_INSLIST] as ins" & vbNewLine
        query += "where PIDX_STATE = 10 and DEF_INACTIVE = 0 and PIDX_HID = '" & If(geraet, "").Replace("'", "''") & "'" & vbNewLine
        query += "and ins.DEF_UID in ('" & FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID.ToString & "','" & FixedGUIDs.IGP_Hausgeraet_Pruefung_1Jaehrig_DEFUID.ToString & "','" & FixedGUIDs.IGP_Hausgeraet_Pruefung_3Jaehrig_DEFUID.ToString & "','" & FixedGUIDs.IGP_Hausgeraet_Pruefung_5Jaehrig_DEFUID.ToString & "')" & vbNewLine
        query += vbNewLine

        Return ds.RunQuery(query)
    End Function


    ''' <summary>
    ''' Joins each check record to its history entry to get the HID and check date for the round,
    ''' giving one row per matching check record; RundgangID is quoted the same way.
    ''' </summary>
    Private Function LoadGeraete(ByVal ds As TORTERIODataSource) As DataTable
        Dim query As String = "SELECT his.EL_ID as HID, gepruef.PRUEF_DAT FROM BGH.RG_ELEMENTE_GEPRUEF as gepruef" & vbNewLine
        query += "inner join BGH.RG_ELEMENTE_HISTORIE as his on gepruef.[RG_EL_HIST_ID] = his.[RG_EL_HIST_ID]" & vbNewLine
        query += "and his.RG_ID = '" & If(RundgangID, "").Replace("'", "''") & "'" & vbNewLine
        Return ds.RunQuery(query)

    End Function


#End Region

End Class

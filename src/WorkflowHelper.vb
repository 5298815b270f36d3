' Shared helpers that find an activity's root workflow, rebuild the workflow's typed event
' parameter or tag data, refresh its event parameters from a data source, and read app settings
' with a default. The context-based entry points follow Parent links to the top activity and work
' on the IBaseWorkflowActivity or BaseSequentialWorkflowActivity found there. ReloadEventParam
' fetches the event's XML by EventId, stores it in EventParamNative, and flattens its text nodes
' into EventParam. Errors during deserialization, tag lookup and setting lookup are caught and
' produce Nothing or the default.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Workflow.ComponentModel
Imports System.Workflow.Runtime
Imports TORTERIO.XMLStructure
Imports System.Xml
Imports System.Xml.Serialization
Imports TORTERIO.PM.Runtime.ClientInterface
Imports System.Xml.Xsl
Imports System.Configuration

Public Class WorkflowHelper
    Public Shared m_ds As Xmlstructure.TORTERIODataSource

    ''' <summary>
    ''' Follows Parent links until an activity has no parent. For example, a step nested in a
    ''' sequence inside the workflow yields the workflow itself, and an activity with no parent is
    ''' returned unchanged.
    ''' </summary>
    Friend Shared Function GetWorkflowFromContext(ByVal executionContext As ActivityExecutionContext) As Activity
        Dim tmpActivity As Activity = executionContext.Activity

        'Locate the root (top) activity in the parent chain:
        While (Not (TryCast(tmpActivity.Parent, Object) Is Nothing))
            tmpActivity = tmpActivity.Parent
        End While

        Return tmpActivity
    End Function

    Friend Shared Function GetParamFromWorkflow(ByVal Workflow As Activity) As Object
        Dim wf As IBaseWorkflowActivity = Nothing
        Dim Param As Object = Nothing

        ' If the workflow does not implement the interface, Nothing is returned before any
        ' property is read.
        If TryCast(Workflow, IBaseWorkflowActivity) Is Nothing Then
            Return Param
        End If

        wf = DirectCast(Workflow, IBaseWorkflowActivity)

        Try
            ' In VB a Nothing string compares equal to String.Empty, so a missing type name or
            ' missing XML also leaves Param as Nothing.
            If wf.EventParamType <> String.Empty AndAlso wf.EventParamNative <> String.Empty Then
                'https://msdn.microsoft.com/de-de/library/system.type.gettype(v=vs.110).aspx

                ' Get the type or return nothing.
                Dim typ As Type = Type.GetType(wf.EventParamType, False, True)
                If Not typ Is Nothing Then
                    Dim serializer As New XmlSerializer(typ)

                    Using sr As StringReader = New StringReader(wf.EventParamNative)
                        ' Param is assigned only after Deserialize succeeds, so XML that does not
                        ' fit the type leaves Param as Nothing through the Catch below.
                        Dim p = serializer.Deserialize(sr)
                        Param = p
                    End Using
                End If
            End If
        Catch ex As Exception
            'Do nothing
        End Try

        Return Param
    End Function

    ''' <summary>
    ''' Returns the workflow's TagData, or Nothing when the workflow does not implement the
    ''' interface or TagData is unset.
    ''' </summary>
    Friend Shared Function GetTagDataFromWorkflow(ByVal Workflow As Activity) As System.Collections.Specialized.NameValueCollection
        Dim wf As IBaseWorkflowActivity = Nothing
        Dim Tag As System.Collections.Specialized.NameValueCollection = Nothing

        If TryCast(Workflow, IBaseWorkflowActivity) Is Nothing Then
            Return Tag
        End If

        wf = DirectCast(Workflow, IBaseWorkflowActivity)

        Try

            If (Not wf.TagData Is Nothing) Then
                Tag = wf.TagData
            End If

        Catch ex As Exception
            'Do nothing
        End Try

        Return Tag
    End Function

    ''' <summary>
    ''' Gets the "FM" data source from the configuration service and reloads the root workflow's
    ''' parameters. The method does nothing when no service is registered, and CType throws if the
    ''' root is not a BaseSequentialWorkflowActivity.
    ''' </summary>
    Friend Shared Sub ReloadEventParam(ByVal executionContext As ActivityExecutionContext)
        Dim configService As DefaultConfigurationService = _
        DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If configService IsNot Nothing Then
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")
            Dim tmpActivity As Activity = executionContext.Activity

            'Locate the root (top) activity in the parent chain:
            While (Not (TryCast(tmpActivity.Parent, Object) Is Nothing))
                tmpActivity = tmpActivity.Parent
            End While

            ReloadEventParam(ds, CType(tmpActivity, BaseSequentialWorkflowActivity))
        End If
    End Sub

    ''' <summary>
    ''' Always overwrites EventParamNative with the stored string for EventId. EventParam is
    ''' replaced only when that string is non-empty and otherwise keeps its previous value.
    ''' </summary>
    Public Shared Sub ReloadEventParam(ByVal ds As TORTERIODataSource, ByVal Workflow As BaseSequentialWorkflowActivity)
        Dim nv As New System.Collections.Specialized.NameValueCollection
        Dim Node As String = String.Empty
        Dim wf As BaseSequentialWorkflowActivity = Nothing

        If Workflow Is Nothing Then Exit Sub

        wf = Workflow

        wf.EventParamNative = PMClient.GetEventParamString(ds, wf.EventId)

        If wf.EventParamNative <> String.Empty Then
            Using sr As StringReader = New StringReader(wf.EventParamNative)
                Using xtr As New XmlTextReader(sr)
                    ' With no resolver, the reader does not fetch external DTDs or entities that
                    ' the string refers to.
                    xtr.XmlResolver = Nothing
                    ' Example: <p>x<a>1</a>y</p> adds p=x and a=1, while "y" is dropped because
                    ' the EndElement of a cleared Node. Nesting is lost, and a repeated element
                    ' name adds a second value under the same key.
                    Do While (xtr.Read())
                        If xtr.NodeType = XmlNodeType.Element Then
                            Node = xtr.Name
                        ElseIf xtr.NodeType = XmlNodeType.EndElement Then
                            Node = String.Empty
                        ElseIf xtr.NodeType = XmlNodeType.Text AndAlso Not Node = String.Empty Then
                            nv.Add(Node, xtr.Value & "")
                        End If
                    Loop
                End Using
            End Using

            ' The collection is a new instance, so the earlier EventParam entries are discarded
            ' rather than merged.
            wf.EventParam = nv
        End If
    End Sub

    ''' <summary>
    ''' Uses an empty string as the default.
    ''' </summary>
    Public Shared Function GetAppSetting(Key As String) As String
        Return GetAppSetting(Key, "")
    End Function

    Public Shared Function GetAppSetting(Key As String, DefaultValue As String) As String

        Try
            ' Contains on AllKeys is a case-sensitive ordinal match, so a key that differs only in
            ' letter case falls through to DefaultValue.
            If ConfigurationManager.AppSettings.AllKeys.Contains(Key) Then
                Dim val As String = ConfigurationManager.AppSettings.Get(Key)
                ' A key that is present but has an empty value is treated the same as an absent
                ' key.
                If val = String.Empty Then
                    Return DefaultValue
                Else
                    Return val
                End If
            End If
        Catch ex As Exception
        End Try

        ' This point is reached when the key is absent or the configuration read threw an
        ' exception.
        Return DefaultValue
    End Function
End Class

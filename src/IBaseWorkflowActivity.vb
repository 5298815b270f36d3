' Contract for root workflow activities that carry event data. WorkflowHelper casts to it to
' deserialize EventParamNative into the type named by EventParamType and to read TagData.
Imports System.Collections.Specialized

Public Interface IBaseWorkflowActivity
    Property Bereich() As String
    Property SubBereich() As String
    Property EventSenderId() As String
    Property EventSenderId2() As String
    Property EventId() As String
    Property EventParam() As NameValueCollection
    Property EventParamType() As String
    Property EventParamNative() As String
    Property CreateUserId() As Integer

    Property TagData() As NameValueCollection
End Interface

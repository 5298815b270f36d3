' Declares three handler signatures for the completion events of the create, status and
' multi-status asynchronous calls. Each handler receives the sender and an event-args object of
' its own matching type.
Namespace GALROFEN.SAP.PinStatus

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0")>  _
    Public Delegate Sub ZpmRkvWsPinsCreateCompletedEventHandler(ByVal sender As Object, ByVal e As ZpmRkvWsPinsCreateCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0")>  _
    Public Delegate Sub ZpmRkvWsPinsStatusCompletedEventHandler(ByVal sender As Object, ByVal e As ZpmRkvWsPinsStatusCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0")>  _
    Public Delegate Sub ZpmRkvWsPinsStatusMultiCompletedEventHandler(ByVal sender As Object, ByVal e As ZpmRkvWsPinsStatusMultiCompletedEventArgs)

End Namespace

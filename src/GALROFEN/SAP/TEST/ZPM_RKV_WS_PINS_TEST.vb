' Repeats the three completion-handler signatures of the PinStatus namespace inside the TEST
' namespace. These delegates are separate types from their PinStatus counterparts.
Namespace GALROFEN.SAP.TEST

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0")>  _
    Public Delegate Sub ZpmRkvWsPinsCreateCompletedEventHandler(ByVal sender As Object, ByVal e As ZpmRkvWsPinsCreateCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0")>  _
    Public Delegate Sub ZpmRkvWsPinsStatusCompletedEventHandler(ByVal sender As Object, ByVal e As ZpmRkvWsPinsStatusCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0")>  _
    Public Delegate Sub ZpmRkvWsPinsStatusMultiCompletedEventHandler(ByVal sender As Object, ByVal e As ZpmRkvWsPinsStatusMultiCompletedEventArgs)

End Namespace

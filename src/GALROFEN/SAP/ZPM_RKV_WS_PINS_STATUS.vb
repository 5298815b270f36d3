' Declares the status call's completion-handler signature in the parent namespace.
Namespace GALROFEN.SAP

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0")>
    Public Delegate Sub ZpmRkvWsPinsStatusCompletedEventHandler(ByVal sender As Object, ByVal e As ZpmRkvWsPinsStatusCompletedEventArgs)

End Namespace

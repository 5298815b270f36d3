' Declares the handler signature for the create call's completion event, which takes the sender
' and the create-completed event args.
Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace GALROFEN.SAP
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0")>  _
    Public Delegate Sub ZpmRkvWsPinsCreateCompletedEventHandler(ByVal sender As Object, ByVal e As ZpmRkvWsPinsCreateCompletedEventArgs)
    
End Namespace

' Defines a WCF SOAP client contract with one HelloWorld operation. Its request and reply are
' wrapped message contracts in the same XML namespace: the request sends an empty HelloWorld
' element, and the reply carries back one string result.
Namespace SLMWS
    
    ''' <summary>
    ''' ConfigurationName ties this contract to the endpoint entry named SLMWS.Service1Soap in the
    ''' application configuration.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute([Namespace]:="http://www.rensavo.com/", ConfigurationName:="SLMWS.Service1Soap")>  _
    Public Interface Service1Soap
        
        ''' <summary>
        ''' A ReplyAction of "*" means no specific reply action is required on the response.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.rensavo.com/HelloWorld", ReplyAction:="*")>  _
        Function HelloWorld(ByVal request As HelloWorldRequest) As HelloWorldResponse
    End Interface

    ''' <summary>The HelloWorld request: a wrapper element with no parts.</summary>
    <System.ServiceModel.MessageContractAttribute(WrapperName:="HelloWorld", WrapperNamespace:="http://www.rensavo.com/", IsWrapped:=True)> _
    Public Class HelloWorldRequest
    End Class

    ''' <summary>The HelloWorld reply, carrying the greeting text.</summary>
    <System.ServiceModel.MessageContractAttribute(WrapperName:="HelloWorldResponse", WrapperNamespace:="http://www.rensavo.com/", IsWrapped:=True)> _
    Public Class HelloWorldResponse
        ''' <summary>
        ''' Order 0 makes this the first and only part of the response body.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://www.rensavo.com/", Order:=0)> _
        Public HelloWorldResult As String
    End Class
    
End Namespace

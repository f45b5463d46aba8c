' WCF service contract for the session web service, whose login and logout operations exchange
' request and response message objects over SOAP.
Option Strict On
Option Explicit On


Namespace FinOn_Session
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/session", ConfigurationName:="FinOn_Session.sessionServicePort")>  _
    Public Interface sessionServicePort
        
        ''' <summary>
        ''' No XmlSerializerFormat is set here, so these operations use the default
        ''' DataContractSerializer.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="login", ReplyAction:="*")>  _
        Function login(ByVal request As loginRequest) As loginResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="logout", ReplyAction:="*")>  _
        Function logout(ByVal request As logoutRequest) As logoutResponse
    End Interface
    
End Namespace

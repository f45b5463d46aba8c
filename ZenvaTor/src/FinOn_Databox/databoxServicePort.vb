' WCF service contract for the databox web service: a channel or proxy built on it sends each
' request message as a SOAP call and returns the matching response message.
Option Strict On
Option Explicit On


Namespace FinOn_Databox
    
    ''' <summary>
    ''' ConfigurationName must match the contract named by the client endpoint configuration.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", ConfigurationName:="FinOn_Databox.databoxServicePort")>  _
    Public Interface databoxServicePort
        
        ''' <summary>
        ''' ReplyAction * accepts any reply action, and XmlSerializer with SupportFaults also reads
        ''' declared SOAP faults.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="getDataboxEntry", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)>  _
        Function getDataboxEntry(ByVal request As getDataboxEntryRequest) As getDataboxEntryResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="getDatabox", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)>  _
        Function getDatabox(ByVal request As getDataboxRequest) As getDataboxResponse
    End Interface
    
End Namespace

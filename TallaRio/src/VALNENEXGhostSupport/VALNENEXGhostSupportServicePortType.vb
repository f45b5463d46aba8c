' Declares the SOAP service contract that the updater uses, through a client built on it, to
' report the outcome of an update run to a remote support endpoint. Each of the three operations
' takes one wrapped request object and returns one wrapped response object. Every operation uses
' RPC style with encoded XmlSerializer formatting and fault support.
Option Strict On
Option Explicit On


Namespace VALNENEXGhostSupport
    
    ''' <summary>
    ''' ConfigurationName ties this contract to the client endpoint entry with the same name in the
    ''' application configuration, so renaming either side breaks the other.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://support.example/soap/VALNENEXGhostSupportService", ConfigurationName:="VALNENEXGhostSupport.VALNENEXGhostSupportServicePortType")>  _
    Public Interface VALNENEXGhostSupportServicePortType
        
        <System.ServiceModel.OperationContractAttribute(Action:="https://support.example/index.php/updateCheck", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true, Style:=System.ServiceModel.OperationFormatStyle.Rpc, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function updateCheck(ByVal request As updateCheckRequest) As updateCheckResponse
        
        ''' <summary>
        ''' updateStatus is the only operation that doUpdate calls, and it calls it with a Customer
        ''' object rather than with an updateStatusRequest.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://support.example/index.php/updateStatus", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true, Style:=System.ServiceModel.OperationFormatStyle.Rpc, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function updateStatus(ByVal request As updateStatusRequest) As updateStatusResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="https://support.example/index.php/transferLogs", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true, Style:=System.ServiceModel.OperationFormatStyle.Rpc, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function transferLogs(ByVal request As transferLogsRequest) As transferLogsResponse
    End Interface
    
End Namespace

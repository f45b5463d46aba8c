Option Strict Off
Option Explicit On

Namespace VALNENEXGhostSupport

    ' Request/response messages of the support contract (RPC/encoded): the wrapper is the operation
    ' element, its single part is soapObjects, the reply part is return.
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="updateCheck", WrapperNamespace:="http://support.example/soap/VALNENEXGhostSupportService", IsWrapped:=true)>  _
    Partial Public Class updateCheckRequest
        ''' <summary>
        ''' The empty Namespace makes the soapObjects part element unqualified, so it is written
        ''' without the wrapper's service namespace. Giving it a namespace would change the element
        ''' the service has to match.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="", Order:=0)>  _
        Public soapObjects As Customer
    End Class

    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="updateCheckResponse", WrapperNamespace:="http://support.example/soap/VALNENEXGhostSupportService", IsWrapped:=true)>  _
    Partial Public Class updateCheckResponse
        ''' <summary>
        ''' The brackets only escape the Visual Basic keyword. The member name, and so the reply
        ''' element inside the updateCheckResponse wrapper, stays return.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="", Order:=0)>  _
        Public [return] As status
    End Class

    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="updateStatus", WrapperNamespace:="http://support.example/soap/VALNENEXGhostSupportService", IsWrapped:=true)>  _
    Partial Public Class updateStatusRequest
        ''' <summary>
        ''' This has the same shape as updateCheckRequest: a single unqualified Customer part. Only
        ''' the wrapper element name differs.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="", Order:=0)>  _
        Public soapObjects As Customer
    End Class

    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="updateStatusResponse", WrapperNamespace:="http://support.example/soap/VALNENEXGhostSupportService", IsWrapped:=true)>  _
    Partial Public Class updateStatusResponse
        ''' <summary>
        ''' This reply is a single Boolean read from the unqualified return element. The updateCheck
        ''' reply carries a status value instead.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="", Order:=0)>  _
        Public [return] As Boolean
    End Class

    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="transferLogs", WrapperNamespace:="http://support.example/soap/VALNENEXGhostSupportService", IsWrapped:=true)>  _
    Partial Public Class transferLogsRequest
        ''' <summary>
        ''' transferLogs is the only request here whose single part is a Supportdata rather than a
        ''' Customer. It is still unqualified and sent as the first body member.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="", Order:=0)>  _
        Public soapObjects As Supportdata
    End Class

    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="transferLogsResponse", WrapperNamespace:="http://support.example/soap/VALNENEXGhostSupportService", IsWrapped:=true)>  _
    Partial Public Class transferLogsResponse
        ''' <summary>
        ''' Order 0 puts this single member first. With one part per message, the order matters only
        ''' if another body member is added to the class.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="", Order:=0)>  _
        Public [return] As Boolean
    End Class

End Namespace

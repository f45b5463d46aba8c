' Defines the request and reply messages for login and logout, plus a client proxy that sends them
' over a ClientBase channel. Each operation has two forms. The message form passes whole objects
' to the channel. The flattened form fills a request from plain arguments, calls the message form
' through the service interface, and unpacks the reply into ByRef outputs and a return value. The
' flattened login returns the reply's id string, while the flattened logout returns rc. Logout,
' like getDatabox and getDataboxEntry, takes tid, benid and id, but nothing in the client links
' these calls or enforces that login runs first.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Serialization
Imports System.ServiceModel

Namespace FinOn_Session
    
    ''' <summary>
    ''' As a wrapped contract, the four fields are nested in a loginRequest element in the session
    ''' namespace and written in ascending Order, so tid comes first and herstellerid last; the
    ''' service must receive them in that sequence.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="loginRequest", WrapperNamespace:="https://finanzonline.bmf.gv.at/fon/ws/session", IsWrapped:=true)>  _
    Public Class loginRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/session", Order:=0)>  _
        Public tid As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/session", Order:=1)>  _
        Public benid As String
        
        ''' <summary>
        ''' The pin is carried as a plain string in the message body, so how it is carried in
        ''' transit depends only on the binding the client is built with.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/session", Order:=2)>  _
        Public pin As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/session", Order:=3)>  _
        Public herstellerid As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Assigns the four values unchecked; a Nothing argument is stored as it is.
        ''' </summary>
        Public Sub New(ByVal tid As String, ByVal benid As String, ByVal pin As String, ByVal herstellerid As String)
            MyBase.New
            Me.tid = tid
            Me.benid = benid
            Me.pin = pin
            Me.herstellerid = herstellerid
        End Sub
    End Class
    
    ''' <summary>
    ''' In this reply, id comes first (Order 0), ahead of rc and msg, unlike the other replies here,
    ''' which start with rc.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="loginResponse", WrapperNamespace:="https://finanzonline.bmf.gv.at/fon/ws/session", IsWrapped:=true)>  _
    Public Class loginResponse
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/session", Order:=0)>  _
        Public id As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/session", Order:=1)>  _
        Public rc As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/session", Order:=2)>  _
        Public msg As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal id As String, ByVal rc As Integer, ByVal msg As String)
            MyBase.New
            Me.id = id
            Me.rc = rc
            Me.msg = msg
        End Sub
    End Class
    
    ''' <summary>
    ''' Carries tid and benid in the same positions as loginRequest, with id in the slot where login
    ''' has pin.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="logoutRequest", WrapperNamespace:="https://finanzonline.bmf.gv.at/fon/ws/session", IsWrapped:=true)>  _
    Public Class logoutRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/session", Order:=0)>  _
        Public tid As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/session", Order:=1)>  _
        Public benid As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/session", Order:=2)>  _
        Public id As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal tid As String, ByVal benid As String, ByVal id As String)
            MyBase.New
            Me.tid = tid
            Me.benid = benid
            Me.id = id
        End Sub
    End Class
    
    ''' <summary>
    ''' Has the same rc-then-msg shape as the start of getDataboxResponse, but without a result
    ''' list.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="logoutResponse", WrapperNamespace:="https://finanzonline.bmf.gv.at/fon/ws/session", IsWrapped:=true)>  _
    Public Class logoutResponse
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/session", Order:=0)>  _
        Public rc As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/session", Order:=1)>  _
        Public msg As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal rc As Integer, ByVal msg As String)
            MyBase.New
            Me.rc = rc
            Me.msg = msg
        End Sub
    End Class
    
    ''' <summary>
    ''' The class implements the session contract itself so the flattened methods can reach the
    ''' message-form methods through the interface. Both operations share the channel held in the
    ''' ClientBase base.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class sessionServicePortClient
        Inherits System.ServiceModel.ClientBase(Of ZenvaTor.FinOn_Session.sessionServicePort)
        Implements ZenvaTor.FinOn_Session.sessionServicePort
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects a named endpoint from configuration; the overloads taking remoteAddress keep
        ''' that endpoint's binding but send to the given address instead.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function login(ByVal request As ZenvaTor.FinOn_Session.loginRequest) As ZenvaTor.FinOn_Session.loginResponse Implements ZenvaTor.FinOn_Session.sessionServicePort.login
            ' Forwards the request unchanged; a transport failure or service fault is thrown here
            ' rather than being reported through rc.
            Return MyBase.Channel.login(request)
        End Function
        
        ''' <summary>
        ''' Returns the reply's id instead of rc, so a caller that needs rc must read it from the
        ''' ByRef argument. If the call throws, rc and msg keep whatever values the caller passed
        ''' in.
        ''' </summary>
        Public Function login(ByVal tid As String, ByVal benid As String, ByVal pin As String, ByVal herstellerid As String, <System.Runtime.InteropServices.OutAttribute()> ByRef rc As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef msg As String) As String
            Dim inValue As ZenvaTor.FinOn_Session.loginRequest = New ZenvaTor.FinOn_Session.loginRequest()
            inValue.tid = tid
            inValue.benid = benid
            inValue.pin = pin
            inValue.herstellerid = herstellerid
            Dim retVal As ZenvaTor.FinOn_Session.loginResponse = CType(Me,ZenvaTor.FinOn_Session.sessionServicePort).login(inValue)
            rc = retVal.rc
            msg = retVal.msg
            Return retVal.id
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function logout(ByVal request As ZenvaTor.FinOn_Session.logoutRequest) As ZenvaTor.FinOn_Session.logoutResponse Implements ZenvaTor.FinOn_Session.sessionServicePort.logout
            Return MyBase.Channel.logout(request)
        End Function
        
        ''' <summary>
        ''' Only msg is a ByRef output and rc is the return value, the reverse of login's flattened
        ''' shape. The id argument goes into the request as given, so a caller passing login's
        ''' result must pass that string unchanged.
        ''' </summary>
        Public Function logout(ByVal tid As String, ByVal benid As String, ByVal id As String, <System.Runtime.InteropServices.OutAttribute()> ByRef msg As String) As Integer
            Dim inValue As ZenvaTor.FinOn_Session.logoutRequest = New ZenvaTor.FinOn_Session.logoutRequest()
            inValue.tid = tid
            inValue.benid = benid
            inValue.id = id
            Dim retVal As ZenvaTor.FinOn_Session.logoutResponse = CType(Me,ZenvaTor.FinOn_Session.sessionServicePort).logout(inValue)
            msg = retVal.msg
            Return retVal.rc
        End Function
    End Class
End Namespace

' Defines the reply message for the databox listing call and a client proxy that sends both
' databox calls over a ClientBase channel. Each call has two forms. One takes and returns whole
' message objects and passes them to the channel. The other copies plain arguments into a request
' object, calls the first form through the service interface, then splits the reply into ByRef
' outputs and an integer return. The listing reply's result array ends up in the caller's ByRef
' result.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Serialization
Imports System.ServiceModel

Namespace FinOn_Databox
    
    ''' <summary>
    ''' As a wrapped contract, the three body members sit inside one getDataboxResponse element in
    ''' the databox namespace and are read in ascending Order, so changing an Order value or the
    ''' namespace changes the XML that must match the service.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="getDataboxResponse", WrapperNamespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", IsWrapped:=true)>  _
    Public Class getDataboxResponse
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=0)>  _
        Public rc As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=1)>  _
        Public msg As String
        
        ''' <summary>
        ''' Under XmlSerializer formatting, XmlElement writes each array item as a repeated result
        ''' element with no enclosing array element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://finanzonline.bmf.gv.at/fon/ws/databox", Order:=2)>  _
        <System.Xml.Serialization.XmlElementAttribute("result")>  _
        Public result() As databoxListEntry
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Stores the arguments unchecked; the array reference is shared with the caller, not
        ''' copied.
        ''' </summary>
        Public Sub New(ByVal rc As Integer, ByVal msg As String, ByVal result() As databoxListEntry)
            MyBase.New
            Me.rc = rc
            Me.msg = msg
            Me.result = result
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class databoxServicePortClient
        Inherits System.ServiceModel.ClientBase(Of ZenvaTor.FinOn_Databox.databoxServicePort)
        Implements ZenvaTor.FinOn_Databox.databoxServicePort
        
        ''' <summary>
        ''' Reads the single endpoint configured for the contract; with none or several configured,
        ''' construction throws.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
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
        Public Function getDataboxEntry(ByVal request As ZenvaTor.FinOn_Databox.getDataboxEntryRequest) As ZenvaTor.FinOn_Databox.getDataboxEntryResponse Implements ZenvaTor.FinOn_Databox.databoxServicePort.getDataboxEntry
            ' The channel opens on first use; transport failures and service faults surface here
            ' as exceptions rather than as an rc value.
            Return MyBase.Channel.getDataboxEntry(request)
        End Function
        
        ''' <summary>
        ''' Fills a getDataboxEntryRequest, sends it through the interface method above, and returns
        ''' rc with msg and result as ByRef outputs; if the call throws, those outputs keep the
        ''' caller's values.
        ''' </summary>
        Public Function getDataboxEntry(ByVal tid As String, ByVal benid As String, ByVal id As String, ByVal applkey As String, <System.Runtime.InteropServices.OutAttribute()> ByRef msg As String, <System.Runtime.InteropServices.OutAttribute()> ByRef result As String) As Integer
            Dim inValue As ZenvaTor.FinOn_Databox.getDataboxEntryRequest = New ZenvaTor.FinOn_Databox.getDataboxEntryRequest()
            inValue.tid = tid
            inValue.benid = benid
            inValue.id = id
            inValue.applkey = applkey
            Dim retVal As ZenvaTor.FinOn_Databox.getDataboxEntryResponse = CType(Me,ZenvaTor.FinOn_Databox.databoxServicePort).getDataboxEntry(inValue)
            msg = retVal.msg
            result = retVal.result
            Return retVal.rc
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function getDatabox(ByVal request As ZenvaTor.FinOn_Databox.getDataboxRequest) As ZenvaTor.FinOn_Databox.getDataboxResponse Implements ZenvaTor.FinOn_Databox.databoxServicePort.getDatabox
            Return MyBase.Channel.getDatabox(request)
        End Function
        
        ''' <summary>
        ''' Follows the same pattern for the listing call: six inputs fill a getDataboxRequest, and
        ''' the reply's result array is handed back by reference. The two Date bounds are value
        ''' types, so both are always assigned on the request.
        ''' </summary>
        Public Function getDatabox(ByVal tid As String, ByVal benid As String, ByVal id As String, ByVal erltyp As String, ByVal ts_zust_von As Date, ByVal ts_zust_bis As Date, <System.Runtime.InteropServices.OutAttribute()> ByRef msg As String, <System.Runtime.InteropServices.OutAttribute()> ByRef result() As ZenvaTor.FinOn_Databox.databoxListEntry) As Integer
            Dim inValue As ZenvaTor.FinOn_Databox.getDataboxRequest = New ZenvaTor.FinOn_Databox.getDataboxRequest()
            inValue.tid = tid
            inValue.benid = benid
            inValue.id = id
            inValue.erltyp = erltyp
            inValue.ts_zust_von = ts_zust_von
            inValue.ts_zust_bis = ts_zust_bis
            Dim retVal As ZenvaTor.FinOn_Databox.getDataboxResponse = CType(Me,ZenvaTor.FinOn_Databox.databoxServicePort).getDatabox(inValue)
            msg = retVal.msg
            result = retVal.result
            Return retVal.rc
        End Function
    End Class
End Namespace

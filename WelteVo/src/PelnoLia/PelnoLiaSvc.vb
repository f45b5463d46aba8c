Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace PelnoLia
    
    ''' <summary>
    ''' The binding name and namespace here, together with the SOAP action and namespaces on each
    ''' method, are what the server matches requests against. Renaming any of them changes the
    ''' message on the wire, not just the Visual Basic name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="PelnoLiaSvcSoap", [Namespace]:="http://service.example/bmdghost")>  _
    Public Class PelnoLiaSvc
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' There is one callback field per operation. Each is created on the first asynchronous
        ''' call of that operation and reused for every later call.
        ''' </summary>
        Private WeBeKu_BeschaeftigtenstandOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set to a delegate for OnWeBeKu_BeitragskontoOperationCompleted the first time
        ''' WeBeKu_BeitragskontoAsync runs, and Nothing before that. Every field in this group is
        ''' read and written without a lock. Two threads making their first call at the same moment
        ''' may each build a delegate. Both delegates point at the same method on this instance, so
        ''' whichever write lands last changes nothing the caller can observe.
        ''' </summary>
        Private WeBeKu_BeitragskontoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Each of these fields must only ever hold its own operation's handler. If one pointed at
        ''' another operation's handler, the wrong Completed event would be raised, and that handler
        ''' would build the wrong event args type around the results.
        ''' </summary>
        Private getWeBeKuBeitragskontoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getWeBeKuBeitragskontoVonBisOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LohnzettelAbfrageOperationCompleted As System.Threading.SendOrPostCallback
        
        Private enableTaskprocessingOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UebertragungsantragOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getLohnzettelOperationCompleted As System.Threading.SendOrPostCallback
        
        Private JahreszusammenstellungOperationCompleted As System.Threading.SendOrPostCallback
        
        Private readSettingsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' getVersion takes no arguments, but its asynchronous path still needs this field. The
        ''' completion handler is what turns the raw InvokeCompletedEventArgs into a
        ''' getVersionCompletedEventArgs for subscribers.
        ''' </summary>
        Private getVersionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getGhostSettingOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ZahlungsplanOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getJahreszusammenstellungOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getAbgabenkontoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getVMSpiegelOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getSaldoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getSaldo2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private getSaldo3OperationCompleted As System.Threading.SendOrPostCallback
        
        Private manuellesAutoverbuchenOperationCompleted As System.Threading.SendOrPostCallback
        
        Private IsBusyTaskStateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getTaskStateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getTaskState2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private quitTaskOperationCompleted As System.Threading.SendOrPostCallback
        
        Private VMSpiegelAktualisierenOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FinOnAbfrageOperationCompleted As System.Threading.SendOrPostCallback
        
        Private VollmachtStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getVollmachtStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getVollmachtStatus2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private getVollmachtStatus3OperationCompleted As System.Threading.SendOrPostCallback
        
        Private VollmachtAendernOperationCompleted As System.Threading.SendOrPostCallback
        
        Private VollmachtAendern2OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' VollmachtAendern3 is the last operation with a callback field. An operation added to
        ''' this class needs its own field here, a matching event, the synchronous method, both
        ''' Async overloads and a handler, all following the same lazy creation pattern.
        ''' </summary>
        Private VollmachtAendern3OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only when the address at construction was local and nobody has since set
        ''' UseDefaultCredentials. While it is false, moving Url from a local address to a remote
        ''' one turns default credentials off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Reads the service address from application settings. Default credentials are switched on
        ''' only when that address is localhost with a port of 1024 or above.
        ''' </summary>
        Public Sub New()
            ' The base constructor runs first, so the protocol's own defaults are in place before
            ' this constructor overwrites Url and the credential setting.
            MyBase.New
            ' This runs the shadowed Url setter below rather than the base property directly, so
            ' the credential rule applies even here.
            Me.Url = My.MySettings.Default.WelteVo_PelnoLia_PelnoLiaSvc
            ' Me.Url reads back through the shadowed getter, which returns the base value that was
            ' just stored. For a settings address at localhost on port 8080 this test is true and
            ' default credentials go on. For any remote host, or for localhost on port 80, it is
            ' false.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Assigning through Me runs the shadowed setter, which marks the choice as
                ' explicit. The next line must come after this one to clear that mark. Without it,
                ' a later switch to a remote Url would keep default credentials on.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local starting address counts as an explicit choice, so later Url changes
                ' never alter UseDefaultCredentials on their own.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' This is Shadows, not Overrides. Code that holds this object as SoapHttpClientProtocol or
        ''' one of its bases reaches the base property and skips the credential bookkeeping below.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                ' Reading has no side effects. All credential bookkeeping happens in the setter,
                ' so calling the getter can never change UseDefaultCredentials.
                Return MyBase.Url
            End Get
            Set
                ' Credentials are dropped only on a move from local to remote, and only if nobody
                ' set them explicitly. For example, going from localhost port 8080 to a remote
                ' host with the flag false clears them. Remote to remote, or local to local,
                ' leaves them as they are.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' MyBase is used so that this automatic change is not recorded as an explicit
                    ' choice.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The old address is tested before this assignment. Moving the assignment earlier
                ' would compare the new address with itself, and credentials would never be
                ' cleared.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment, even of the current value, marks the choice as explicit and stops the
        ''' Url setter from changing it afterwards.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                ' Returns whatever the base holds, including a value the Url setter cleared
                ' through MyBase. The getter and the explicit flag can therefore disagree: after a
                ' move to a remote host the flag is still false while credentials are already off.
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' The base value is written first and the flag second. Neither line raises events
                ' or calls back into this class, so nothing can observe the state between the two
                ' writes.
                MyBase.UseDefaultCredentials = value
                ' Only the constructor ever sets this flag back to false. After any assignment to
                ' UseDefaultCredentials, the Url setter leaves credentials alone for the rest of
                ' this object's life.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each event is raised once for every completed asynchronous call of its operation,
        ''' whether the call succeeded, failed or was cancelled. The event args carry the error and
        ''' the cancelled flag, so a handler must check them before reading the result.
        ''' </summary>
        Public Event WeBeKu_BeschaeftigtenstandCompleted As WeBeKu_BeschaeftigtenstandCompletedEventHandler
        
        ''' <summary>
        ''' Raised from OnWeBeKu_BeitragskontoOperationCompleted. Handlers run on the
        ''' synchronization context that was current when WeBeKu_BeitragskontoAsync was called. A
        ''' call started on a UI thread completes on that thread; a call started on a thread with no
        ''' context completes on a thread-pool thread.
        ''' </summary>
        Public Event WeBeKu_BeitragskontoCompleted As WeBeKu_BeitragskontoCompletedEventHandler
        
        Public Event getWeBeKuBeitragskontoCompleted As getWeBeKuBeitragskontoCompletedEventHandler
        
        Public Event getWeBeKuBeitragskontoVonBisCompleted As getWeBeKuBeitragskontoVonBisCompletedEventHandler
        
        Public Event LohnzettelAbfrageCompleted As LohnzettelAbfrageCompletedEventHandler
        
        Public Event enableTaskprocessingCompleted As enableTaskprocessingCompletedEventHandler
        
        Public Event UebertragungsantragCompleted As UebertragungsantragCompletedEventHandler
        
        Public Event getLohnzettelCompleted As getLohnzettelCompletedEventHandler
        
        Public Event JahreszusammenstellungCompleted As JahreszusammenstellungCompletedEventHandler
        
        Public Event readSettingsCompleted As readSettingsCompletedEventHandler
        
        Public Event getVersionCompleted As getVersionCompletedEventHandler
        
        Public Event getInfoCompleted As getInfoCompletedEventHandler
        
        Public Event getGhostSettingCompleted As getGhostSettingCompletedEventHandler
        
        Public Event ZahlungsplanCompleted As ZahlungsplanCompletedEventHandler
        
        Public Event getJahreszusammenstellungCompleted As getJahreszusammenstellungCompletedEventHandler
        
        Public Event getAbgabenkontoCompleted As getAbgabenkontoCompletedEventHandler
        
        Public Event getVMSpiegelCompleted As getVMSpiegelCompletedEventHandler
        
        ''' <summary>
        ''' getSaldoCompleted, getSaldo2Completed and getSaldo3Completed are separate events. A
        ''' handler attached to one never hears about calls made through the other two.
        ''' </summary>
        Public Event getSaldoCompleted As getSaldoCompletedEventHandler
        
        Public Event getSaldo2Completed As getSaldo2CompletedEventHandler
        
        Public Event getSaldo3Completed As getSaldo3CompletedEventHandler
        
        Public Event manuellesAutoverbuchenCompleted As manuellesAutoverbuchenCompletedEventHandler
        
        Public Event IsBusyTaskStateCompleted As IsBusyTaskStateCompletedEventHandler
        
        Public Event getTaskStateCompleted As getTaskStateCompletedEventHandler
        
        Public Event getTaskState2Completed As getTaskState2CompletedEventHandler
        
        Public Event quitTaskCompleted As quitTaskCompletedEventHandler
        
        Public Event VMSpiegelAktualisierenCompleted As VMSpiegelAktualisierenCompletedEventHandler
        
        Public Event FinOnAbfrageCompleted As FinOnAbfrageCompletedEventHandler
        
        Public Event VollmachtStatusCompleted As VollmachtStatusCompletedEventHandler
        
        Public Event getVollmachtStatusCompleted As getVollmachtStatusCompletedEventHandler
        
        Public Event getVollmachtStatus2Completed As getVollmachtStatus2CompletedEventHandler
        
        Public Event getVollmachtStatus3Completed As getVollmachtStatus3CompletedEventHandler
        
        ''' <summary>
        ''' Each VollmachtAendern variant has its own event. A caller that switches from
        ''' VollmachtAendernAsync to VollmachtAendern3Async must also move its handler to
        ''' VollmachtAendern3Completed, or the result goes unseen.
        ''' </summary>
        Public Event VollmachtAendernCompleted As VollmachtAendernCompletedEventHandler
        
        Public Event VollmachtAendern2Completed As VollmachtAendern2CompletedEventHandler
        
        Public Event VollmachtAendern3Completed As VollmachtAendern3CompletedEventHandler
        
        ''' <summary>
        ''' This uses wrapped, literal document style, so parameter names become element names in
        ''' the request. Renaming a parameter of this method changes the message the server
        ''' receives.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/WeBeKu_Beschaeftigtenstand", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function WeBeKu_Beschaeftigtenstand(ByVal Firma As Long, ByVal BeitragskontoNr As String, ByVal FAStNr As String, ByVal Stichtag As String, ByVal FinOnlineTeilnehmer As String, ByVal FinOnlineBenutzer As String, ByVal FinOnlinePin As String) As Long
            ' Invoke finds the method by this name and serializes the array by position against
            ' the parameters above, so the array order must match the signature. A SOAP fault from
            ' the server surfaces here as SoapException; nothing in this class catches it.
            Dim results() As Object = Me.Invoke("WeBeKu_Beschaeftigtenstand", New Object() {Firma, BeitragskontoNr, FAStNr, Stichtag, FinOnlineTeilnehmer, FinOnlineBenutzer, FinOnlinePin})
            ' With Option Strict Off, CType turns a missing (Nothing) return value into 0, which
            ' cannot be told apart from a real 0 sent by the server.
            Return CType(results(0),Long)
        End Function
        
        ''' <summary>
        ''' This overload passes Nothing as userState, so calls started this way cannot be told
        ''' apart by UserState in the completion event.
        ''' </summary>
        Public Overloads Sub WeBeKu_BeschaeftigtenstandAsync(ByVal Firma As Long, ByVal BeitragskontoNr As String, ByVal FAStNr As String, ByVal Stichtag As String, ByVal FinOnlineTeilnehmer As String, ByVal FinOnlineBenutzer As String, ByVal FinOnlinePin As String)
            ' Forwards to the overload below with Nothing in place of userState. The seven values
            ' keep their order, so the request body is identical to one sent by the synchronous
            ' method.
            Me.WeBeKu_BeschaeftigtenstandAsync(Firma, BeitragskontoNr, FAStNr, Stichtag, FinOnlineTeilnehmer, FinOnlineBenutzer, FinOnlinePin, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns as soon as the request is queued. The result and any error arrive only through
        ''' WeBeKu_BeschaeftigtenstandCompleted, never as an exception here.
        ''' </summary>
        Public Overloads Sub WeBeKu_BeschaeftigtenstandAsync(ByVal Firma As Long, ByVal BeitragskontoNr As String, ByVal FAStNr As String, ByVal Stichtag As String, ByVal FinOnlineTeilnehmer As String, ByVal FinOnlineBenutzer As String, ByVal FinOnlinePin As String, ByVal userState As Object)
            ' The delegate is created once and kept, so every call of this operation completes
            ' through the same handler method.
            If (Me.WeBeKu_BeschaeftigtenstandOperationCompleted Is Nothing) Then
                ' AddressOf on an instance method captures Me, so the stored delegate always
                ' raises events on this proxy object and on no other.
                Me.WeBeKu_BeschaeftigtenstandOperationCompleted = AddressOf Me.OnWeBeKu_BeschaeftigtenstandOperationCompleted
            End If
            ' userState comes back unchanged in the event args, and it is the value CancelAsync
            ' uses to find this call.
            Me.InvokeAsync("WeBeKu_Beschaeftigtenstand", New Object() {Firma, BeitragskontoNr, FAStNr, Stichtag, FinOnlineTeilnehmer, FinOnlineBenutzer, FinOnlinePin}, Me.WeBeKu_BeschaeftigtenstandOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the InvokeCompletedEventArgs that InvokeAsync passes to the callback, on the
        ''' context captured when the call was started.
        ''' </summary>
        Private Sub OnWeBeKu_BeschaeftigtenstandOperationCompleted(ByVal arg As Object)
            ' This is the hidden backing field Visual Basic creates for the event. With no handler
            ' attached, the result, including any server fault, is dropped without trace.
            If (Not (Me.WeBeKu_BeschaeftigtenstandCompletedEvent) Is Nothing) Then
                ' The cast depends on InvokeAsync handing an InvokeCompletedEventArgs to the
                ' callback. This private method is passed as a callback only in the InvokeAsync
                ' call above, so no other argument type reaches it.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed on unchanged; no result is
                ' read here, so a failed call does not throw in this method.
                RaiseEvent WeBeKu_BeschaeftigtenstandCompleted(Me, New WeBeKu_BeschaeftigtenstandCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This takes the same arguments as WeBeKu_Beschaeftigtenstand without Stichtag, in the
        ''' same order with Firma first.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/WeBeKu_Beitragskonto", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function WeBeKu_Beitragskonto(ByVal Firma As Long, ByVal BeitragskontoNr As String, ByVal FAStNr As String, ByVal FinOnlineTeilnehmer As String, ByVal FinOnlineBenutzer As String, ByVal FinOnlinePin As String) As Long
            ' Invoke blocks the calling thread until the response arrives or the base Timeout
            ' expires. It sends the six values in signature order: Firma, BeitragskontoNr, FAStNr,
            ' FinOnlineTeilnehmer, FinOnlineBenutzer, FinOnlinePin.
            Dim results() As Object = Me.Invoke("WeBeKu_Beitragskonto", New Object() {Firma, BeitragskontoNr, FAStNr, FinOnlineTeilnehmer, FinOnlineBenutzer, FinOnlinePin})
            ' results holds the return value first, followed by any ByRef parameters. This
            ' operation has none, so the array has exactly one element and index 0 is the return
            ' value.
            Return CType(results(0),Long)
        End Function
        
        ''' <summary>
        ''' Convenience overload that passes Nothing as userState. A caller that may want to cancel
        ''' this particular call later must use the overload below and supply a state object of its
        ''' own.
        ''' </summary>
        Public Overloads Sub WeBeKu_BeitragskontoAsync(ByVal Firma As Long, ByVal BeitragskontoNr As String, ByVal FAStNr As String, ByVal FinOnlineTeilnehmer As String, ByVal FinOnlineBenutzer As String, ByVal FinOnlinePin As String)
            Me.WeBeKu_BeitragskontoAsync(Firma, BeitragskontoNr, FAStNr, FinOnlineTeilnehmer, FinOnlineBenutzer, FinOnlinePin, Nothing)
        End Sub
        
        ''' <summary>
        ''' The New Object() array is built when this method runs, so later changes to the caller's
        ''' variables do not alter the queued request.
        ''' </summary>
        Public Overloads Sub WeBeKu_BeitragskontoAsync(ByVal Firma As Long, ByVal BeitragskontoNr As String, ByVal FAStNr As String, ByVal FinOnlineTeilnehmer As String, ByVal FinOnlineBenutzer As String, ByVal FinOnlinePin As String, ByVal userState As Object)
            If (Me.WeBeKu_BeitragskontoOperationCompleted Is Nothing) Then
                Me.WeBeKu_BeitragskontoOperationCompleted = AddressOf Me.OnWeBeKu_BeitragskontoOperationCompleted
            End If
            ' Returns before the network exchange finishes. When the exchange ends, the base posts
            ' WeBeKu_BeitragskontoOperationCompleted to the context captured here, carrying the
            ' results, the error, the cancelled flag and userState.
            Me.InvokeAsync("WeBeKu_Beitragskonto", New Object() {Firma, BeitragskontoNr, FAStNr, FinOnlineTeilnehmer, FinOnlineBenutzer, FinOnlinePin}, Me.WeBeKu_BeitragskontoOperationCompleted, userState)
        End Sub
        
        Private Sub OnWeBeKu_BeitragskontoOperationCompleted(ByVal arg As Object)
            ' RaiseEvent already does nothing when no handler is attached. This earlier check also
            ' skips the cast and the allocation of an event args object for calls that nobody
            ' listens to.
            If (Not (Me.WeBeKu_BeitragskontoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' No conversion of the result happens in this method. The args object receives the
                ' raw Results array exactly as InvokeAsync produced it.
                RaiseEvent WeBeKu_BeitragskontoCompleted(Me, New WeBeKu_BeitragskontoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The first attribute argument is the SOAPAction value the server dispatches on. In
        ''' wrapped style the request element is named after the method, getWeBeKuBeitragskonto, so
        ''' renaming the method changes the request even when the action string stays the same.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getWeBeKuBeitragskonto", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getWeBeKuBeitragskonto(ByVal TaskID As Long) As System.Data.DataSet
            ' The whole request is the single Long TaskID, sent as one element. How the server
            ' answers an unknown TaskID is up to the server; if it answers with a fault, Invoke
            ' throws.
            Dim results() As Object = Me.Invoke("getWeBeKuBeitragskonto", New Object() {TaskID})
            ' CType leaves Nothing as Nothing, so a response without a DataSet yields Nothing. The
            ' DataSet's tables and columns are whatever the server's schema says; nothing here
            ' checks them.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' With Nothing as userState, the getWeBeKuBeitragskontoCompleted handler gets no hint
        ''' about which TaskID a result belongs to.
        ''' </summary>
        Public Overloads Sub getWeBeKuBeitragskontoAsync(ByVal TaskID As Long)
            Me.getWeBeKuBeitragskontoAsync(TaskID, Nothing)
        End Sub
        
        Public Overloads Sub getWeBeKuBeitragskontoAsync(ByVal TaskID As Long, ByVal userState As Object)
            If (Me.getWeBeKuBeitragskontoOperationCompleted Is Nothing) Then
                Me.getWeBeKuBeitragskontoOperationCompleted = AddressOf Me.OngetWeBeKuBeitragskontoOperationCompleted
            End If
            ' The event args carry only Results, Error, Cancelled and UserState, never the
            ' arguments that were sent. Passing the TaskID, or an object that holds it, as
            ' userState is the only way a handler can tell the results of concurrent calls apart.
            Me.InvokeAsync("getWeBeKuBeitragskonto", New Object() {TaskID}, Me.getWeBeKuBeitragskontoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Same shape as every other handler in this class: it checks for subscribers, casts the
        ''' argument, and raises the event again with a typed args object.
        ''' </summary>
        Private Sub OngetWeBeKuBeitragskontoOperationCompleted(ByVal arg As Object)
            If (Not (Me.getWeBeKuBeitragskontoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getWeBeKuBeitragskontoCompleted(Me, New getWeBeKuBeitragskontoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getWeBeKuBeitragskontoVonBis", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getWeBeKuBeitragskontoVonBis(ByVal VonDatum As String, ByVal BisDatum As String) As System.Data.DataSet
            ' VonDatum and BisDatum are plain strings. No date parsing or formatting happens here,
            ' so the text the caller passes reaches the server exactly as given.
            Dim results() As Object = Me.Invoke("getWeBeKuBeitragskontoVonBis", New Object() {VonDatum, BisDatum})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub getWeBeKuBeitragskontoVonBisAsync(ByVal VonDatum As String, ByVal BisDatum As String)
            Me.getWeBeKuBeitragskontoVonBisAsync(VonDatum, BisDatum, Nothing)
        End Sub
        
        Public Overloads Sub getWeBeKuBeitragskontoVonBisAsync(ByVal VonDatum As String, ByVal BisDatum As String, ByVal userState As Object)
            If (Me.getWeBeKuBeitragskontoVonBisOperationCompleted Is Nothing) Then
                Me.getWeBeKuBeitragskontoVonBisOperationCompleted = AddressOf Me.OngetWeBeKuBeitragskontoVonBisOperationCompleted
            End If
            ' Both parameters are String, so swapping VonDatum and BisDatum, here or in the
            ' caller, compiles without complaint and sends the range reversed.
            Me.InvokeAsync("getWeBeKuBeitragskontoVonBis", New Object() {VonDatum, BisDatum}, Me.getWeBeKuBeitragskontoVonBisOperationCompleted, userState)
        End Sub
        
        Private Sub OngetWeBeKuBeitragskontoVonBisOperationCompleted(ByVal arg As Object)
            If (Not (Me.getWeBeKuBeitragskontoVonBisCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getWeBeKuBeitragskontoVonBisCompleted(Me, New getWeBeKuBeitragskontoVonBisCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/LohnzettelAbfrage", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LohnzettelAbfrage(ByVal FASteuerNummer As String, ByVal Jahr As Short) As Long
            ' Jahr is a Short, so the year must fit between -32768 and 32767. With Option Strict
            ' Off, an Integer year converts implicitly at the call site and throws
            ' OverflowException above 32767 before this method runs.
            Dim results() As Object = Me.Invoke("LohnzettelAbfrage", New Object() {FASteuerNummer, Jahr})
            ' The Long result is handed straight back. Nothing in this class stores it, so a
            ' caller that needs it for a later call must keep it itself.
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub LohnzettelAbfrageAsync(ByVal FASteuerNummer As String, ByVal Jahr As Short)
            Me.LohnzettelAbfrageAsync(FASteuerNummer, Jahr, Nothing)
        End Sub
        
        Public Overloads Sub LohnzettelAbfrageAsync(ByVal FASteuerNummer As String, ByVal Jahr As Short, ByVal userState As Object)
            If (Me.LohnzettelAbfrageOperationCompleted Is Nothing) Then
                Me.LohnzettelAbfrageOperationCompleted = AddressOf Me.OnLohnzettelAbfrageOperationCompleted
            End If
            ' String first and Short second, matching the synchronous method. The serializer
            ' matches array elements to parameter types by position, so a reordered array would
            ' not fit the types it expects.
            Me.InvokeAsync("LohnzettelAbfrage", New Object() {FASteuerNummer, Jahr}, Me.LohnzettelAbfrageOperationCompleted, userState)
        End Sub
        
        Private Sub OnLohnzettelAbfrageOperationCompleted(ByVal arg As Object)
            If (Not (Me.LohnzettelAbfrageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LohnzettelAbfrageCompleted(Me, New LohnzettelAbfrageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/enableTaskprocessing", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function enableTaskprocessing(ByVal TrueFalse As Boolean) As Boolean
            ' TrueFalse is boxed into the one-element array and written as xs:boolean text, either
            ' true or false.
            Dim results() As Object = Me.Invoke("enableTaskprocessing", New Object() {TrueFalse})
            ' A missing return value becomes False under CType, the same as an explicit False.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' If two of these calls are started with different values and no userState, the handlers
        ''' cannot tell which result belongs to which request, because nothing here fixes the order
        ''' in which completions arrive.
        ''' </summary>
        Public Overloads Sub enableTaskprocessingAsync(ByVal TrueFalse As Boolean)
            Me.enableTaskprocessingAsync(TrueFalse, Nothing)
        End Sub
        
        Public Overloads Sub enableTaskprocessingAsync(ByVal TrueFalse As Boolean, ByVal userState As Object)
            If (Me.enableTaskprocessingOperationCompleted Is Nothing) Then
                Me.enableTaskprocessingOperationCompleted = AddressOf Me.OnenableTaskprocessingOperationCompleted
            End If
            Me.InvokeAsync("enableTaskprocessing", New Object() {TrueFalse}, Me.enableTaskprocessingOperationCompleted, userState)
        End Sub
        
        Private Sub OnenableTaskprocessingOperationCompleted(ByVal arg As Object)
            If (Not (Me.enableTaskprocessingCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent enableTaskprocessingCompleted(Me, New enableTaskprocessingCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/Uebertragungsantrag", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Uebertragungsantrag(ByVal Betrag As Double, ByVal FAStNr_Mandant As String) As Long
            ' Betrag is a Double, so an amount such as 0.1 travels as the nearest binary value. A
            ' Decimal passed by the caller widens to Double without error but keeps only about 15
            ' to 17 significant digits.
            Dim results() As Object = Me.Invoke("Uebertragungsantrag", New Object() {Betrag, FAStNr_Mandant})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub UebertragungsantragAsync(ByVal Betrag As Double, ByVal FAStNr_Mandant As String)
            Me.UebertragungsantragAsync(Betrag, FAStNr_Mandant, Nothing)
        End Sub
        
        ''' <summary>
        ''' Betrag comes before FAStNr_Mandant. In LohnzettelAbfrage and Jahreszusammenstellung the
        ''' string comes first, so the array below must keep this method's own order.
        ''' </summary>
        Public Overloads Sub UebertragungsantragAsync(ByVal Betrag As Double, ByVal FAStNr_Mandant As String, ByVal userState As Object)
            If (Me.UebertragungsantragOperationCompleted Is Nothing) Then
                Me.UebertragungsantragOperationCompleted = AddressOf Me.OnUebertragungsantragOperationCompleted
            End If
            Me.InvokeAsync("Uebertragungsantrag", New Object() {Betrag, FAStNr_Mandant}, Me.UebertragungsantragOperationCompleted, userState)
        End Sub
        
        Private Sub OnUebertragungsantragOperationCompleted(ByVal arg As Object)
            If (Not (Me.UebertragungsantragCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UebertragungsantragCompleted(Me, New UebertragungsantragCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getLohnzettel", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getLohnzettel(ByVal TaskID As Long) As Lohnzettel()
            ' This sends the same single-TaskID request as getWeBeKuBeitragskonto, but the
            ' response is read as an array of Lohnzettel instead of a DataSet.
            Dim results() As Object = Me.Invoke("getLohnzettel", New Object() {TaskID})
            ' CType to Lohnzettel() succeeds for an array of that type and gives Nothing for a
            ' missing value. Callers must test for Nothing before reading Length or looping over
            ' the result.
            Return CType(results(0),Lohnzettel())
        End Function
        
        Public Overloads Sub getLohnzettelAsync(ByVal TaskID As Long)
            Me.getLohnzettelAsync(TaskID, Nothing)
        End Sub
        
        Public Overloads Sub getLohnzettelAsync(ByVal TaskID As Long, ByVal userState As Object)
            If (Me.getLohnzettelOperationCompleted Is Nothing) Then
                Me.getLohnzettelOperationCompleted = AddressOf Me.OngetLohnzettelOperationCompleted
            End If
            ' A getLohnzettelCompleted handler receives the array only through the event args. If
            ' several calls are outstanding with userState Nothing, their arrays cannot be matched
            ' to the TaskIDs that produced them.
            Me.InvokeAsync("getLohnzettel", New Object() {TaskID}, Me.getLohnzettelOperationCompleted, userState)
        End Sub
        
        Private Sub OngetLohnzettelOperationCompleted(ByVal arg As Object)
            If (Not (Me.getLohnzettelCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getLohnzettelCompleted(Me, New getLohnzettelCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/Jahreszusammenstellung", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Jahreszusammenstellung(ByVal FASteuerNummer As String, ByVal Jahr As Short) As Long
            ' This has the same argument shape as LohnzettelAbfrage, a string and a Short year,
            ' but a different SOAP action. The compiler cannot tell the two apart, so calling the
            ' wrong one sends a well-formed but different request.
            Dim results() As Object = Me.Invoke("Jahreszusammenstellung", New Object() {FASteuerNummer, Jahr})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub JahreszusammenstellungAsync(ByVal FASteuerNummer As String, ByVal Jahr As Short)
            Me.JahreszusammenstellungAsync(FASteuerNummer, Jahr, Nothing)
        End Sub
        
        Public Overloads Sub JahreszusammenstellungAsync(ByVal FASteuerNummer As String, ByVal Jahr As Short, ByVal userState As Object)
            If (Me.JahreszusammenstellungOperationCompleted Is Nothing) Then
                Me.JahreszusammenstellungOperationCompleted = AddressOf Me.OnJahreszusammenstellungOperationCompleted
            End If
            Me.InvokeAsync("Jahreszusammenstellung", New Object() {FASteuerNummer, Jahr}, Me.JahreszusammenstellungOperationCompleted, userState)
        End Sub
        
        Private Sub OnJahreszusammenstellungOperationCompleted(ByVal arg As Object)
            If (Not (Me.JahreszusammenstellungCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent JahreszusammenstellungCompleted(Me, New JahreszusammenstellungCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/readSettings", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function readSettings() As Long
            ' New Object(-1) {} declares an upper bound of -1, which means zero elements. The
            ' wrapped request element for readSettings therefore carries no children.
            Dim results() As Object = Me.Invoke("readSettings", New Object(-1) {})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub readSettingsAsync()
            Me.readSettingsAsync(Nothing)
        End Sub
        
        Public Overloads Sub readSettingsAsync(ByVal userState As Object)
            If (Me.readSettingsOperationCompleted Is Nothing) Then
                Me.readSettingsOperationCompleted = AddressOf Me.OnreadSettingsOperationCompleted
            End If
            Me.InvokeAsync("readSettings", New Object(-1) {}, Me.readSettingsOperationCompleted, userState)
        End Sub
        
        Private Sub OnreadSettingsOperationCompleted(ByVal arg As Object)
            If (Not (Me.readSettingsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent readSettingsCompleted(Me, New readSettingsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getVersion", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getVersion() As String
            ' Like readSettings, this sends an empty argument array, and the only data that comes
            ' back is one string.
            Dim results() As Object = Me.Invoke("getVersion", New Object(-1) {})
            ' A missing return value stays Nothing rather than becoming an empty string.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub getVersionAsync()
            Me.getVersionAsync(Nothing)
        End Sub
        
        Public Overloads Sub getVersionAsync(ByVal userState As Object)
            If (Me.getVersionOperationCompleted Is Nothing) Then
                Me.getVersionOperationCompleted = AddressOf Me.OngetVersionOperationCompleted
            End If
            Me.InvokeAsync("getVersion", New Object(-1) {}, Me.getVersionOperationCompleted, userState)
        End Sub
        
        Private Sub OngetVersionOperationCompleted(ByVal arg As Object)
            If (Not (Me.getVersionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getVersionCompleted(Me, New getVersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getInfo", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getInfo() As String
            ' getInfo has the same shape as getVersion, no arguments and one String result. The
            ' two differ only in their SOAP action and element names.
            Dim results() As Object = Me.Invoke("getInfo", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub getInfoAsync()
            Me.getInfoAsync(Nothing)
        End Sub
        
        Public Overloads Sub getInfoAsync(ByVal userState As Object)
            If (Me.getInfoOperationCompleted Is Nothing) Then
                Me.getInfoOperationCompleted = AddressOf Me.OngetInfoOperationCompleted
            End If
            Me.InvokeAsync("getInfo", New Object(-1) {}, Me.getInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OngetInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.getInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getInfoCompleted(Me, New getInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getGhostSetting", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getGhostSetting(ByVal sKey As String) As String
            ' sKey is passed on as given. Nothing here checks it for Nothing before it is sent.
            Dim results() As Object = Me.Invoke("getGhostSetting", New Object() {sKey})
            ' A missing value stays Nothing after CType, so callers should test for Nothing before
            ' using the returned text.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub getGhostSettingAsync(ByVal sKey As String)
            Me.getGhostSettingAsync(sKey, Nothing)
        End Sub
        
        Public Overloads Sub getGhostSettingAsync(ByVal sKey As String, ByVal userState As Object)
            If (Me.getGhostSettingOperationCompleted Is Nothing) Then
                Me.getGhostSettingOperationCompleted = AddressOf Me.OngetGhostSettingOperationCompleted
            End If
            Me.InvokeAsync("getGhostSetting", New Object() {sKey}, Me.getGhostSettingOperationCompleted, userState)
        End Sub
        
        Private Sub OngetGhostSettingOperationCompleted(ByVal arg As Object)
            If (Not (Me.getGhostSettingCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getGhostSettingCompleted(Me, New getGhostSettingCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/Zahlungsplan", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Zahlungsplan(ByVal FASteuerNummer As String, ByVal Firma As Long, ByVal eMail As String) As Long
            ' Sends three values in the order FASteuerNummer, Firma, eMail. eMail is not validated
            ' here, so any text, including Nothing, goes to the server.
            Dim results() As Object = Me.Invoke("Zahlungsplan", New Object() {FASteuerNummer, Firma, eMail})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub ZahlungsplanAsync(ByVal FASteuerNummer As String, ByVal Firma As Long, ByVal eMail As String)
            Me.ZahlungsplanAsync(FASteuerNummer, Firma, eMail, Nothing)
        End Sub
        
        Public Overloads Sub ZahlungsplanAsync(ByVal FASteuerNummer As String, ByVal Firma As Long, ByVal eMail As String, ByVal userState As Object)
            If (Me.ZahlungsplanOperationCompleted Is Nothing) Then
                Me.ZahlungsplanOperationCompleted = AddressOf Me.OnZahlungsplanOperationCompleted
            End If
            Me.InvokeAsync("Zahlungsplan", New Object() {FASteuerNummer, Firma, eMail}, Me.ZahlungsplanOperationCompleted, userState)
        End Sub
        
        Private Sub OnZahlungsplanOperationCompleted(ByVal arg As Object)
            If (Not (Me.ZahlungsplanCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ZahlungsplanCompleted(Me, New ZahlungsplanCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getJahreszusammenstellung", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getJahreszusammenstellung(ByVal TaskID As Long) As System.Data.DataSet
            ' Another TaskID lookup that returns a DataSet. Its table layout comes from the schema
            ' embedded in the response, not from anything declared in this class.
            Dim results() As Object = Me.Invoke("getJahreszusammenstellung", New Object() {TaskID})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub getJahreszusammenstellungAsync(ByVal TaskID As Long)
            Me.getJahreszusammenstellungAsync(TaskID, Nothing)
        End Sub
        
        Public Overloads Sub getJahreszusammenstellungAsync(ByVal TaskID As Long, ByVal userState As Object)
            If (Me.getJahreszusammenstellungOperationCompleted Is Nothing) Then
                Me.getJahreszusammenstellungOperationCompleted = AddressOf Me.OngetJahreszusammenstellungOperationCompleted
            End If
            Me.InvokeAsync("getJahreszusammenstellung", New Object() {TaskID}, Me.getJahreszusammenstellungOperationCompleted, userState)
        End Sub
        
        Private Sub OngetJahreszusammenstellungOperationCompleted(ByVal arg As Object)
            If (Not (Me.getJahreszusammenstellungCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getJahreszusammenstellungCompleted(Me, New getJahreszusammenstellungCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getAbgabenkonto", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getAbgabenkonto(ByVal TaskID As Long) As System.Data.DataSet
            ' The request and return shape match getJahreszusammenstellung and
            ' getWeBeKuBeitragskonto. Only the SOAP action and the element names differ.
            Dim results() As Object = Me.Invoke("getAbgabenkonto", New Object() {TaskID})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub getAbgabenkontoAsync(ByVal TaskID As Long)
            Me.getAbgabenkontoAsync(TaskID, Nothing)
        End Sub
        
        Public Overloads Sub getAbgabenkontoAsync(ByVal TaskID As Long, ByVal userState As Object)
            If (Me.getAbgabenkontoOperationCompleted Is Nothing) Then
                Me.getAbgabenkontoOperationCompleted = AddressOf Me.OngetAbgabenkontoOperationCompleted
            End If
            Me.InvokeAsync("getAbgabenkonto", New Object() {TaskID}, Me.getAbgabenkontoOperationCompleted, userState)
        End Sub
        
        Private Sub OngetAbgabenkontoOperationCompleted(ByVal arg As Object)
            If (Not (Me.getAbgabenkontoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getAbgabenkontoCompleted(Me, New getAbgabenkontoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getVMSpiegel", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getVMSpiegel(ByVal FIRMENNR As Long) As System.Data.DataSet
            ' The parameter is spelled FIRMENNR. In wrapped literal style that exact spelling
            ' becomes the request element name, and XML names are case sensitive, so renaming it
            ' to match the Firma used elsewhere would change the request.
            Dim results() As Object = Me.Invoke("getVMSpiegel", New Object() {FIRMENNR})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub getVMSpiegelAsync(ByVal FIRMENNR As Long)
            Me.getVMSpiegelAsync(FIRMENNR, Nothing)
        End Sub
        
        Public Overloads Sub getVMSpiegelAsync(ByVal FIRMENNR As Long, ByVal userState As Object)
            If (Me.getVMSpiegelOperationCompleted Is Nothing) Then
                Me.getVMSpiegelOperationCompleted = AddressOf Me.OngetVMSpiegelOperationCompleted
            End If
            Me.InvokeAsync("getVMSpiegel", New Object() {FIRMENNR}, Me.getVMSpiegelOperationCompleted, userState)
        End Sub
        
        Private Sub OngetVMSpiegelOperationCompleted(ByVal arg As Object)
            If (Not (Me.getVMSpiegelCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getVMSpiegelCompleted(Me, New getVMSpiegelCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getSaldo", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getSaldo(ByVal FAStNr As String) As System.Data.DataSet
            ' getSaldo, getSaldo2 and getSaldo3 each take one String and return a DataSet, and
            ' differ only in their SOAP action. The compiler cannot catch a call to the wrong one.
            Dim results() As Object = Me.Invoke("getSaldo", New Object() {FAStNr})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub getSaldoAsync(ByVal FAStNr As String)
            Me.getSaldoAsync(FAStNr, Nothing)
        End Sub
        
        Public Overloads Sub getSaldoAsync(ByVal FAStNr As String, ByVal userState As Object)
            If (Me.getSaldoOperationCompleted Is Nothing) Then
                Me.getSaldoOperationCompleted = AddressOf Me.OngetSaldoOperationCompleted
            End If
            Me.InvokeAsync("getSaldo", New Object() {FAStNr}, Me.getSaldoOperationCompleted, userState)
        End Sub
        
        Private Sub OngetSaldoOperationCompleted(ByVal arg As Object)
            If (Not (Me.getSaldoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getSaldoCompleted(Me, New getSaldoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getSaldo2", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getSaldo2(ByVal FAStNr As String) As System.Data.DataSet
            ' Sends the same request as getSaldo, but with the action and element names ending in
            ' 2. The DataSet that comes back carries its own embedded schema, so its layout is
            ' read from the response.
            Dim results() As Object = Me.Invoke("getSaldo2", New Object() {FAStNr})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub getSaldo2Async(ByVal FAStNr As String)
            Me.getSaldo2Async(FAStNr, Nothing)
        End Sub
        
        Public Overloads Sub getSaldo2Async(ByVal FAStNr As String, ByVal userState As Object)
            If (Me.getSaldo2OperationCompleted Is Nothing) Then
                Me.getSaldo2OperationCompleted = AddressOf Me.OngetSaldo2OperationCompleted
            End If
            Me.InvokeAsync("getSaldo2", New Object() {FAStNr}, Me.getSaldo2OperationCompleted, userState)
        End Sub
        
        Private Sub OngetSaldo2OperationCompleted(ByVal arg As Object)
            If (Not (Me.getSaldo2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getSaldo2Completed(Me, New getSaldo2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getSaldo3", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getSaldo3(ByVal FAStNr As String) As System.Data.DataSet
            ' The third of the getSaldo methods. FAStNr is sent as text exactly as given, with no
            ' format check here.
            Dim results() As Object = Me.Invoke("getSaldo3", New Object() {FAStNr})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub getSaldo3Async(ByVal FAStNr As String)
            Me.getSaldo3Async(FAStNr, Nothing)
        End Sub
        
        Public Overloads Sub getSaldo3Async(ByVal FAStNr As String, ByVal userState As Object)
            If (Me.getSaldo3OperationCompleted Is Nothing) Then
                Me.getSaldo3OperationCompleted = AddressOf Me.OngetSaldo3OperationCompleted
            End If
            Me.InvokeAsync("getSaldo3", New Object() {FAStNr}, Me.getSaldo3OperationCompleted, userState)
        End Sub
        
        Private Sub OngetSaldo3OperationCompleted(ByVal arg As Object)
            If (Not (Me.getSaldo3CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getSaldo3Completed(Me, New getSaldo3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/manuellesAutoverbuchen", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function manuellesAutoverbuchen(ByVal FASteuerNummer As String, ByVal Firma As Long) As Long
            ' FASteuerNummer comes first and Firma, a Long, second. WeBeKu_Beitragskonto uses the
            ' opposite order and puts Firma first.
            Dim results() As Object = Me.Invoke("manuellesAutoverbuchen", New Object() {FASteuerNummer, Firma})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub manuellesAutoverbuchenAsync(ByVal FASteuerNummer As String, ByVal Firma As Long)
            Me.manuellesAutoverbuchenAsync(FASteuerNummer, Firma, Nothing)
        End Sub
        
        Public Overloads Sub manuellesAutoverbuchenAsync(ByVal FASteuerNummer As String, ByVal Firma As Long, ByVal userState As Object)
            If (Me.manuellesAutoverbuchenOperationCompleted Is Nothing) Then
                Me.manuellesAutoverbuchenOperationCompleted = AddressOf Me.OnmanuellesAutoverbuchenOperationCompleted
            End If
            Me.InvokeAsync("manuellesAutoverbuchen", New Object() {FASteuerNummer, Firma}, Me.manuellesAutoverbuchenOperationCompleted, userState)
        End Sub
        
        Private Sub OnmanuellesAutoverbuchenOperationCompleted(ByVal arg As Object)
            If (Not (Me.manuellesAutoverbuchenCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent manuellesAutoverbuchenCompleted(Me, New manuellesAutoverbuchenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/IsBusyTaskState", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsBusyTaskState() As BusyTask
            ' Takes no arguments; the response is read as a single BusyTask value.
            Dim results() As Object = Me.Invoke("IsBusyTaskState", New Object(-1) {})
            ' CType only casts the deserialized object to BusyTask. What the caller can read from
            ' it depends on BusyTask's own members.
            Return CType(results(0),BusyTask)
        End Function
        
        Public Overloads Sub IsBusyTaskStateAsync()
            Me.IsBusyTaskStateAsync(Nothing)
        End Sub
        
        Public Overloads Sub IsBusyTaskStateAsync(ByVal userState As Object)
            If (Me.IsBusyTaskStateOperationCompleted Is Nothing) Then
                Me.IsBusyTaskStateOperationCompleted = AddressOf Me.OnIsBusyTaskStateOperationCompleted
            End If
            Me.InvokeAsync("IsBusyTaskState", New Object(-1) {}, Me.IsBusyTaskStateOperationCompleted, userState)
        End Sub
        
        Private Sub OnIsBusyTaskStateOperationCompleted(ByVal arg As Object)
            If (Not (Me.IsBusyTaskStateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent IsBusyTaskStateCompleted(Me, New IsBusyTaskStateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getTaskState", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getTaskState(ByVal TaskID As Long) As TaskState
            ' One TaskID in and a TaskState out. Nothing here caches states, so polling means
            ' calling again, with a full round trip each time.
            Dim results() As Object = Me.Invoke("getTaskState", New Object() {TaskID})
            Return CType(results(0),TaskState)
        End Function
        
        Public Overloads Sub getTaskStateAsync(ByVal TaskID As Long)
            Me.getTaskStateAsync(TaskID, Nothing)
        End Sub
        
        Public Overloads Sub getTaskStateAsync(ByVal TaskID As Long, ByVal userState As Object)
            If (Me.getTaskStateOperationCompleted Is Nothing) Then
                Me.getTaskStateOperationCompleted = AddressOf Me.OngetTaskStateOperationCompleted
            End If
            ' Each poll through getTaskStateAsync is a separate request with a separate event.
            ' Overlapping polls for the same TaskID may complete in any order, so a handler cannot
            ' assume that the latest event holds the newest state.
            Me.InvokeAsync("getTaskState", New Object() {TaskID}, Me.getTaskStateOperationCompleted, userState)
        End Sub
        
        Private Sub OngetTaskStateOperationCompleted(ByVal arg As Object)
            If (Not (Me.getTaskStateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getTaskStateCompleted(Me, New getTaskStateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getTaskState2", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getTaskState2(ByVal TaskID As Long) As TaskState2
            ' getTaskState2 takes the same TaskID, but its response is read as TaskState2, a
            ' different type. A caller switching between the two methods must also switch the
            ' result type it expects.
            Dim results() As Object = Me.Invoke("getTaskState2", New Object() {TaskID})
            Return CType(results(0),TaskState2)
        End Function
        
        Public Overloads Sub getTaskState2Async(ByVal TaskID As Long)
            Me.getTaskState2Async(TaskID, Nothing)
        End Sub
        
        Public Overloads Sub getTaskState2Async(ByVal TaskID As Long, ByVal userState As Object)
            If (Me.getTaskState2OperationCompleted Is Nothing) Then
                Me.getTaskState2OperationCompleted = AddressOf Me.OngetTaskState2OperationCompleted
            End If
            Me.InvokeAsync("getTaskState2", New Object() {TaskID}, Me.getTaskState2OperationCompleted, userState)
        End Sub
        
        Private Sub OngetTaskState2OperationCompleted(ByVal arg As Object)
            If (Not (Me.getTaskState2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getTaskState2Completed(Me, New getTaskState2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/quitTask", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function quitTask(ByVal TaskID As Long) As Boolean
            ' The Boolean is the only outcome this method reports. A transport failure or server
            ' fault throws from Invoke instead of producing False.
            Dim results() As Object = Me.Invoke("quitTask", New Object() {TaskID})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub quitTaskAsync(ByVal TaskID As Long)
            Me.quitTaskAsync(TaskID, Nothing)
        End Sub
        
        Public Overloads Sub quitTaskAsync(ByVal TaskID As Long, ByVal userState As Object)
            If (Me.quitTaskOperationCompleted Is Nothing) Then
                Me.quitTaskOperationCompleted = AddressOf Me.OnquitTaskOperationCompleted
            End If
            ' Once the request has gone out, CancelAsync with this call's userState only stops the
            ' proxy from waiting. Whether the server has already carried out quitTask cannot be
            ' seen from this side.
            Me.InvokeAsync("quitTask", New Object() {TaskID}, Me.quitTaskOperationCompleted, userState)
        End Sub
        
        Private Sub OnquitTaskOperationCompleted(ByVal arg As Object)
            If (Not (Me.quitTaskCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent quitTaskCompleted(Me, New quitTaskCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/VMSpiegelAktualisieren", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VMSpiegelAktualisieren() As Long
            ' Sends no arguments and gets one Long back, the same shape as readSettings.
            Dim results() As Object = Me.Invoke("VMSpiegelAktualisieren", New Object(-1) {})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub VMSpiegelAktualisierenAsync()
            Me.VMSpiegelAktualisierenAsync(Nothing)
        End Sub
        
        Public Overloads Sub VMSpiegelAktualisierenAsync(ByVal userState As Object)
            If (Me.VMSpiegelAktualisierenOperationCompleted Is Nothing) Then
                Me.VMSpiegelAktualisierenOperationCompleted = AddressOf Me.OnVMSpiegelAktualisierenOperationCompleted
            End If
            ' The request carries no arguments, so userState is the only thing that lets a handler
            ' tell overlapping VMSpiegelAktualisieren calls apart.
            Me.InvokeAsync("VMSpiegelAktualisieren", New Object(-1) {}, Me.VMSpiegelAktualisierenOperationCompleted, userState)
        End Sub
        
        Private Sub OnVMSpiegelAktualisierenOperationCompleted(ByVal arg As Object)
            If (Not (Me.VMSpiegelAktualisierenCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VMSpiegelAktualisierenCompleted(Me, New VMSpiegelAktualisierenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/FinOnAbfrage", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function FinOnAbfrage(ByVal FASteuerNummer As String) As Long
            ' One string argument, FASteuerNummer, and a Long result, which follows the same
            ' missing-value rule as the other Long results.
            Dim results() As Object = Me.Invoke("FinOnAbfrage", New Object() {FASteuerNummer})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub FinOnAbfrageAsync(ByVal FASteuerNummer As String)
            Me.FinOnAbfrageAsync(FASteuerNummer, Nothing)
        End Sub
        
        Public Overloads Sub FinOnAbfrageAsync(ByVal FASteuerNummer As String, ByVal userState As Object)
            If (Me.FinOnAbfrageOperationCompleted Is Nothing) Then
                Me.FinOnAbfrageOperationCompleted = AddressOf Me.OnFinOnAbfrageOperationCompleted
            End If
            Me.InvokeAsync("FinOnAbfrage", New Object() {FASteuerNummer}, Me.FinOnAbfrageOperationCompleted, userState)
        End Sub
        
        Private Sub OnFinOnAbfrageOperationCompleted(ByVal arg As Object)
            If (Not (Me.FinOnAbfrageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent FinOnAbfrageCompleted(Me, New FinOnAbfrageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/VollmachtStatus", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VollmachtStatus(ByVal FASteuerNummer As String, ByVal FIRMENNR As Long) As Long
            ' Uses the same string-then-Long order as manuellesAutoverbuchen, but the second
            ' element is named FIRMENNR rather than Firma, after the parameter name.
            Dim results() As Object = Me.Invoke("VollmachtStatus", New Object() {FASteuerNummer, FIRMENNR})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub VollmachtStatusAsync(ByVal FASteuerNummer As String, ByVal FIRMENNR As Long)
            Me.VollmachtStatusAsync(FASteuerNummer, FIRMENNR, Nothing)
        End Sub
        
        Public Overloads Sub VollmachtStatusAsync(ByVal FASteuerNummer As String, ByVal FIRMENNR As Long, ByVal userState As Object)
            If (Me.VollmachtStatusOperationCompleted Is Nothing) Then
                Me.VollmachtStatusOperationCompleted = AddressOf Me.OnVollmachtStatusOperationCompleted
            End If
            Me.InvokeAsync("VollmachtStatus", New Object() {FASteuerNummer, FIRMENNR}, Me.VollmachtStatusOperationCompleted, userState)
        End Sub
        
        Private Sub OnVollmachtStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.VollmachtStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VollmachtStatusCompleted(Me, New VollmachtStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getVollmachtStatus", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getVollmachtStatus(ByVal TaskID As Long) As VollmachtResponse
            ' Each getVollmachtStatus variant reads its own response type: this one reads
            ' VollmachtResponse, and the 2 and 3 variants read VollmachtResponse2 and
            ' VollmachtResponse3.
            Dim results() As Object = Me.Invoke("getVollmachtStatus", New Object() {TaskID})
            Return CType(results(0),VollmachtResponse)
        End Function
        
        Public Overloads Sub getVollmachtStatusAsync(ByVal TaskID As Long)
            Me.getVollmachtStatusAsync(TaskID, Nothing)
        End Sub
        
        Public Overloads Sub getVollmachtStatusAsync(ByVal TaskID As Long, ByVal userState As Object)
            If (Me.getVollmachtStatusOperationCompleted Is Nothing) Then
                Me.getVollmachtStatusOperationCompleted = AddressOf Me.OngetVollmachtStatusOperationCompleted
            End If
            Me.InvokeAsync("getVollmachtStatus", New Object() {TaskID}, Me.getVollmachtStatusOperationCompleted, userState)
        End Sub
        
        Private Sub OngetVollmachtStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.getVollmachtStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getVollmachtStatusCompleted(Me, New getVollmachtStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getVollmachtStatus2", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getVollmachtStatus2(ByVal TaskID As Long) As VollmachtResponse2
            ' Same single-TaskID request as getVollmachtStatus; only the action, the element names
            ' and the result type differ.
            Dim results() As Object = Me.Invoke("getVollmachtStatus2", New Object() {TaskID})
            Return CType(results(0),VollmachtResponse2)
        End Function
        
        Public Overloads Sub getVollmachtStatus2Async(ByVal TaskID As Long)
            Me.getVollmachtStatus2Async(TaskID, Nothing)
        End Sub
        
        Public Overloads Sub getVollmachtStatus2Async(ByVal TaskID As Long, ByVal userState As Object)
            If (Me.getVollmachtStatus2OperationCompleted Is Nothing) Then
                Me.getVollmachtStatus2OperationCompleted = AddressOf Me.OngetVollmachtStatus2OperationCompleted
            End If
            Me.InvokeAsync("getVollmachtStatus2", New Object() {TaskID}, Me.getVollmachtStatus2OperationCompleted, userState)
        End Sub
        
        Private Sub OngetVollmachtStatus2OperationCompleted(ByVal arg As Object)
            If (Not (Me.getVollmachtStatus2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getVollmachtStatus2Completed(Me, New getVollmachtStatus2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/getVollmachtStatus3", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getVollmachtStatus3(ByVal TaskID As Long) As VollmachtResponse3
            ' The last variant of the status lookup. A Nothing result stays Nothing after the cast
            ' to VollmachtResponse3, so callers should test for it before reading members.
            Dim results() As Object = Me.Invoke("getVollmachtStatus3", New Object() {TaskID})
            Return CType(results(0),VollmachtResponse3)
        End Function
        
        Public Overloads Sub getVollmachtStatus3Async(ByVal TaskID As Long)
            Me.getVollmachtStatus3Async(TaskID, Nothing)
        End Sub
        
        Public Overloads Sub getVollmachtStatus3Async(ByVal TaskID As Long, ByVal userState As Object)
            If (Me.getVollmachtStatus3OperationCompleted Is Nothing) Then
                Me.getVollmachtStatus3OperationCompleted = AddressOf Me.OngetVollmachtStatus3OperationCompleted
            End If
            Me.InvokeAsync("getVollmachtStatus3", New Object() {TaskID}, Me.getVollmachtStatus3OperationCompleted, userState)
        End Sub
        
        Private Sub OngetVollmachtStatus3OperationCompleted(ByVal arg As Object)
            If (Not (Me.getVollmachtStatus3CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getVollmachtStatus3Completed(Me, New getVollmachtStatus3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/VollmachtAendern", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VollmachtAendern(ByVal vmreq As VollmachtRequest) As Long
            ' vmreq is serialized as one element, with its content taken from the members of
            ' VollmachtRequest. Nothing here checks vmreq for Nothing before sending.
            Dim results() As Object = Me.Invoke("VollmachtAendern", New Object() {vmreq})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub VollmachtAendernAsync(ByVal vmreq As VollmachtRequest)
            Me.VollmachtAendernAsync(vmreq, Nothing)
        End Sub
        
        Public Overloads Sub VollmachtAendernAsync(ByVal vmreq As VollmachtRequest, ByVal userState As Object)
            If (Me.VollmachtAendernOperationCompleted Is Nothing) Then
                Me.VollmachtAendernOperationCompleted = AddressOf Me.OnVollmachtAendernOperationCompleted
            End If
            Me.InvokeAsync("VollmachtAendern", New Object() {vmreq}, Me.VollmachtAendernOperationCompleted, userState)
        End Sub
        
        Private Sub OnVollmachtAendernOperationCompleted(ByVal arg As Object)
            If (Not (Me.VollmachtAendernCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VollmachtAendernCompleted(Me, New VollmachtAendernCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/VollmachtAendern2", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VollmachtAendern2(ByVal vmreq As VollmachtRequest2) As Long
            ' Same single-request, Long-result shape as VollmachtAendern, with VollmachtRequest2
            ' as the argument type.
            Dim results() As Object = Me.Invoke("VollmachtAendern2", New Object() {vmreq})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub VollmachtAendern2Async(ByVal vmreq As VollmachtRequest2)
            Me.VollmachtAendern2Async(vmreq, Nothing)
        End Sub
        
        Public Overloads Sub VollmachtAendern2Async(ByVal vmreq As VollmachtRequest2, ByVal userState As Object)
            If (Me.VollmachtAendern2OperationCompleted Is Nothing) Then
                Me.VollmachtAendern2OperationCompleted = AddressOf Me.OnVollmachtAendern2OperationCompleted
            End If
            Me.InvokeAsync("VollmachtAendern2", New Object() {vmreq}, Me.VollmachtAendern2OperationCompleted, userState)
        End Sub
        
        Private Sub OnVollmachtAendern2OperationCompleted(ByVal arg As Object)
            If (Not (Me.VollmachtAendern2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VollmachtAendern2Completed(Me, New VollmachtAendern2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://service.example/bmdghost/VollmachtAendern3", RequestNamespace:="http://service.example/bmdghost", ResponseNamespace:="http://service.example/bmdghost", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VollmachtAendern3(ByVal vmreq As VollmachtRequest3) As Long
            ' Unlike the getSaldo methods, the three VollmachtAendern variants take distinct
            ' request types. The compiler does catch a request object built for the wrong variant.
            Dim results() As Object = Me.Invoke("VollmachtAendern3", New Object() {vmreq})
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub VollmachtAendern3Async(ByVal vmreq As VollmachtRequest3)
            Me.VollmachtAendern3Async(vmreq, Nothing)
        End Sub
        
        Public Overloads Sub VollmachtAendern3Async(ByVal vmreq As VollmachtRequest3, ByVal userState As Object)
            If (Me.VollmachtAendern3OperationCompleted Is Nothing) Then
                Me.VollmachtAendern3OperationCompleted = AddressOf Me.OnVollmachtAendern3OperationCompleted
            End If
            Me.InvokeAsync("VollmachtAendern3", New Object() {vmreq}, Me.VollmachtAendern3OperationCompleted, userState)
        End Sub
        
        Private Sub OnVollmachtAendern3OperationCompleted(ByVal arg As Object)
            If (Not (Me.VollmachtAendern3CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Like every handler here, this runs on the context captured by
                ' VollmachtAendern3Async. An exception thrown by a subscriber propagates out of
                ' this method on that context, not back to the code that started the call.
                RaiseEvent VollmachtAendern3Completed(Me, New VollmachtAendern3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Makes the base's CancelAsync public. It matches pending calls by the userState given
        ''' when each call was started.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' If no pending call matches userState, the base call does nothing. If one matches,
            ' that call ends as cancelled, and its Completed event is still raised with Cancelled
            ' set.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing is answered with false before the Uri constructor runs, because that
            ' constructor throws on Nothing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' A Nothing address counts as remote here, so the Url setter's local-to-remote
                ' check cannot fire when the old address is Nothing.
                Return false
            End If
            ' The Uri constructor throws UriFormatException on a relative or malformed address. A
            ' bad settings value therefore fails in the class constructor or the Url setter,
            ' before any service call is made.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' When the address names no port, Port holds the scheme's default (80 for http, 443
            ' for https), so a plain localhost address is treated as non-local here.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                ' Example: host LOCALHOST with port 1024 passes both tests and returns true. The
                ' same host on port 1023 fails the port test and falls through to false.
                Return true
            End If
            ' Reached for every other host, and for localhost on any port below 1024, including
            ' the scheme's default port.
            Return false
        End Function
    End Class
    
End Namespace

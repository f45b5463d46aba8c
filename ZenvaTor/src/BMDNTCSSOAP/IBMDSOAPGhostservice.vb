Option Strict Off
Option Explicit On

Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace BMDNTCSSOAP

    ''' <summary>
    ''' Client of the accounting server's SOAP interface IBMDSOAPGhost (RPC/encoded). Operation Op is
    ''' sent as element Op in namespace urn:IBMDSOAPGhost with the one part Request and SOAPAction "urn:IBMDSOAPGhost#Op";
    ''' the answer OpResponse holds the part return. Every call but Login carries the session from
    ''' Login in the header TBMDSOAPSession (http://www.bmd.at/soap) when TBMDSOAPSessionValue is set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="IBMDSOAPGhostbinding", [Namespace]:="urn:IBMDSOAPGhost")>  _
    Partial Public Class IBMDSOAPGhostservice
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Each SoapHeaderAttribute below names this field, so the framework reads it on every call
        ''' after Login and no method sets it itself. Assign it after Login and before any other
        ''' operation. All calls on one instance read this same field, so one instance carries one
        ''' session at a time.
        ''' </summary>
        Public TBMDSOAPSessionValue As TBMDSOAPSession

        ''' <summary>
        ''' Only Url is set here. Timeout, credentials and proxy keep the base class defaults, so
        ''' callers who need other values change them on the instance before the first call.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This fixed default points to port 1222 on the local machine, and nothing in this
            ' class reads it from settings. To reach a server elsewhere, callers overwrite Url
            ' after construction.
            Me.Url = "http://localhost:1222/soap/IBMDSOAPGhost"
        End Sub

        ''' <summary>
        ''' Login is the only operation here without SoapHeaderAttribute. It therefore goes out with
        ''' no session header, even if TBMDSOAPSessionValue still holds a session from an earlier
        ''' Login.
        ''' </summary>
        <SoapRpcMethodAttribute("urn:IBMDSOAPGhost#Login", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function Login(ByVal Request As TBMDLoginRequest) As <SoapElementAttribute("return")> TBMDLoginResponse
            ' Invoke serializes the argument array in parameter order, posts it, and returns the
            ' response parts as an Object array. Index 0 is the single "return" part, which is
            ' cast to the declared type. A SOAP fault reaches the caller as a SoapException and a
            ' transport failure as a WebException, with nothing caught here.
            Return CType(Me.Invoke("Login", New Object() {Request})(0), TBMDLoginResponse)
        End Function

        ''' <summary>
        ''' The header is sent with direction In only, so the framework never writes a reply header
        ''' back into TBMDSOAPSessionValue. After Logout the field still holds the ended session
        ''' until the caller clears or replaces it.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#Logout", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function Logout(ByVal Request As TBMDLogoutRequest) As <SoapElementAttribute("return")> TBMDLogoutResponse
            ' The call is synchronous: the thread waits until the reply arrives or Timeout
            ' elapses, which is 100 seconds by default in the base class.
            Return CType(Me.Invoke("Logout", New Object() {Request})(0), TBMDLogoutResponse)
        End Function

        ''' <summary>
        ''' The attribute sets no RequestElementName, so the request element on the wire takes this
        ''' method's own name. Renaming the method therefore changes what the server receives, and
        ''' the string passed to Invoke must change with it.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#BMDNTCSSOAPServiceBaseInfo", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function BMDNTCSSOAPServiceBaseInfo(ByVal Request As TBMDNTCSSOAPServiceBaseInfoRequest) As <SoapElementAttribute("return")> TBMDNTCSSOAPServiceBaseInfoResponse
            ' Invoke finds this method's metadata by the name string. A string that doesn't match
            ' the enclosing method's name fails at run time, not at compile time.
            Return CType(Me.Invoke("BMDNTCSSOAPServiceBaseInfo", New Object() {Request})(0), TBMDNTCSSOAPServiceBaseInfoResponse)
        End Function

        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GetCustomerInfo", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GetCustomerInfo(ByVal Request As TBMDGetCustomerInfoRequest) As <SoapElementAttribute("return")> TBMDGetCustomerInfoResponse
            Return CType(Me.Invoke("GetCustomerInfo", New Object() {Request})(0), TBMDGetCustomerInfoResponse)
        End Function

        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GetPackageInfo", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GetPackageInfo(ByVal Request As TBMDGetPackageInfoRequest) As <SoapElementAttribute("return")> TBMDGetPackageInfoResponse
            Return CType(Me.Invoke("GetPackageInfo", New Object() {Request})(0), TBMDGetPackageInfoResponse)
        End Function

        ''' <summary>
        ''' The operation name lacks "Ghost", but both the request and response types carry it. The
        ''' type names don't follow the operation name, so they can't be derived from it.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GetLicences", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GetLicences(ByVal Request As TBMDGhostGetLicencesRequest) As <SoapElementAttribute("return")> TBMDGhostGetLicencesResponse
            Return CType(Me.Invoke("GetLicences", New Object() {Request})(0), TBMDGhostGetLicencesResponse)
        End Function

        ''' <summary>
        ''' Unlike most operations here, the types are named TBMDTaskStatusRequest and
        ''' TBMDTaskStatusResponse, without "Get".
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GetTaskStatus", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GetTaskStatus(ByVal Request As TBMDTaskStatusRequest) As <SoapElementAttribute("return")> TBMDTaskStatusResponse
            ' The object returned is whatever the serializer built from the "return" part. CType
            ' only narrows it to the declared type.
            Return CType(Me.Invoke("GetTaskStatus", New Object() {Request})(0), TBMDTaskStatusResponse)
        End Function

        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostFirmenbuchOnlineValues", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostFirmenbuchOnlineValues(ByVal Request As TBMDGhostFirmenbuchOnlineValuesRequest) As <SoapElementAttribute("return")> TBMDGhostFirmenbuchOnlineValuesResponse
            Return CType(Me.Invoke("GhostFirmenbuchOnlineValues", New Object() {Request})(0), TBMDGhostFirmenbuchOnlineValuesResponse)
        End Function

        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostFinOnlineValues", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostFinOnlineValues(ByVal Request As TBMDGhostFinOnlineValuesRequest) As <SoapElementAttribute("return")> TBMDGhostFinOnlineValuesResponse
            Return CType(Me.Invoke("GhostFinOnlineValues", New Object() {Request})(0), TBMDGhostFinOnlineValuesResponse)
        End Function

        ''' <summary>
        ''' GhostFirmenbuchOnlineValues, GhostFinOnlineValues and this operation each have their own
        ''' request and response pair. A change to one of these types affects only its own
        ''' operation.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostGetOnlineValues", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostGetOnlineValues(ByVal Request As TBMDGhostGetOnlineValuesRequest) As <SoapElementAttribute("return")> TBMDGhostGetOnlineValuesResponse
            Return CType(Me.Invoke("GhostGetOnlineValues", New Object() {Request})(0), TBMDGhostGetOnlineValuesResponse)
        End Function

        ''' <summary>
        ''' GhostGetFirmenbuchNrListe2 takes this same request type. Changing
        ''' TBMDGhostGetFirmenbuchNrListeRequest therefore alters both requests.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostGetFirmenbuchNrListe", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostGetFirmenbuchNrListe(ByVal Request As TBMDGhostGetFirmenbuchNrListeRequest) As <SoapElementAttribute("return")> TBMDGhostGetFirmenbuchNrListeResponse
            Return CType(Me.Invoke("GhostGetFirmenbuchNrListe", New Object() {Request})(0), TBMDGhostGetFirmenbuchNrListeResponse)
        End Function

        ''' <summary>
        ''' This operation sends the same request type as GhostGetFirmenbuchNrListe but expects
        ''' TBMDGhostGetFirmenbuchNrListeResponse2. Only the element name and SOAPAction, both
        ''' ending in 2, tell the two calls apart on the wire.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostGetFirmenbuchNrListe2", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostGetFirmenbuchNrListe2(ByVal Request As TBMDGhostGetFirmenbuchNrListeRequest) As <SoapElementAttribute("return")> TBMDGhostGetFirmenbuchNrListeResponse2
            ' The cast target differs from the one in GhostGetFirmenbuchNrListe. The two results
            ' can't be used in place of each other without conversion.
            Return CType(Me.Invoke("GhostGetFirmenbuchNrListe2", New Object() {Request})(0), TBMDGhostGetFirmenbuchNrListeResponse2)
        End Function

        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostGetFirmenbuchPerson", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostGetFirmenbuchPerson(ByVal Request As TBMDGhostGetFirmenbuchPersonRequest) As <SoapElementAttribute("return")> TBMDGhostGetFirmenbuchPersonResponse
            Return CType(Me.Invoke("GhostGetFirmenbuchPerson", New Object() {Request})(0), TBMDGhostGetFirmenbuchPersonResponse)
        End Function

        ''' <summary>
        ''' The request and response types follow the operation name with Request and Response
        ''' added, as most operations here do.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostGetPersonBySteuerNr", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostGetPersonBySteuerNr(ByVal Request As TBMDGhostGetPersonBySteuerNrRequest) As <SoapElementAttribute("return")> TBMDGhostGetPersonBySteuerNrResponse
            Return CType(Me.Invoke("GhostGetPersonBySteuerNr", New Object() {Request})(0), TBMDGhostGetPersonBySteuerNrResponse)
        End Function

        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostGetZustaendigkeit", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostGetZustaendigkeit(ByVal Request As TBMDGhostGetZustaendigkeitRequest) As <SoapElementAttribute("return")> TBMDGhostGetZustaendigkeitResponse
            Return CType(Me.Invoke("GhostGetZustaendigkeit", New Object() {Request})(0), TBMDGhostGetZustaendigkeitResponse)
        End Function

        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostGetFristArt", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostGetFristArt(ByVal Request As TBMDGhostGetFristArtRequest) As <SoapElementAttribute("return")> TBMDGhostGetFristArtResponse
            Return CType(Me.Invoke("GhostGetFristArt", New Object() {Request})(0), TBMDGhostGetFristArtResponse)
        End Function

        ''' <summary>
        ''' The operation name reads "Buchungsparameter", but the types are named
        ''' TBMDGetBuchungsParamRequest and TBMDGetBuchungsParamResponse, without "Ghost".
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostGetBuchungsparameter", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostGetBuchungsparameter(ByVal Request As TBMDGetBuchungsParamRequest) As <SoapElementAttribute("return")> TBMDGetBuchungsParamResponse
            Return CType(Me.Invoke("GhostGetBuchungsparameter", New Object() {Request})(0), TBMDGetBuchungsParamResponse)
        End Function

        ''' <summary>
        ''' Only the request type carries the suffix 2 (TBMDGhostCreateAufgabeRequest2). The
        ''' response is the plain TBMDGhostCreateAufgabeResponse.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostCreateAufgabe2", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostCreateAufgabe2(ByVal Request As TBMDGhostCreateAufgabeRequest2) As <SoapElementAttribute("return")> TBMDGhostCreateAufgabeResponse
            ' The element name and SOAPAction both end in 2. Dropping the suffix here or in the
            ' attribute would address a different server operation.
            Return CType(Me.Invoke("GhostCreateAufgabe2", New Object() {Request})(0), TBMDGhostCreateAufgabeResponse)
        End Function

        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostCreateDocument", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostCreateDocument(ByVal Request As TBMDGhostCreateDocumentRequest) As <SoapElementAttribute("return")> TBMDGhostCreateDocumentResponse
            Return CType(Me.Invoke("GhostCreateDocument", New Object() {Request})(0), TBMDGhostCreateDocumentResponse)
        End Function

        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostCreateFrist", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostCreateFrist(ByVal Request As TBMDGhostCreateFristRequest) As <SoapElementAttribute("return")> TBMDGhostCreateFristResponse
            Return CType(Me.Invoke("GhostCreateFrist", New Object() {Request})(0), TBMDGhostCreateFristResponse)
        End Function

        ''' <summary>
        ''' The suffix 2 appears only in the operation name, SOAPAction and element. The request and
        ''' response types have no suffix.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostDBXGetUnreadEntries2", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostDBXGetUnreadEntries2(ByVal Request As TBMDGhostDBXGetUnreadEntriesRequest) As <SoapElementAttribute("return")> TBMDGhostDBXGetUnreadEntriesResponse
            ' The Invoke string must keep the suffix 2 to match the method name, even though the
            ' cast target has none.
            Return CType(Me.Invoke("GhostDBXGetUnreadEntries2", New Object() {Request})(0), TBMDGhostDBXGetUnreadEntriesResponse)
        End Function

        ''' <summary>
        ''' The request type is its own class, TBMDGhostDBXMarkEntriesAsReadRequest. Nothing in this
        ''' client carries values over from GhostDBXGetUnreadEntries2, so the caller fills the
        ''' request itself.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostDBXMarkEntriesAsRead", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostDBXMarkEntriesAsRead(ByVal Request As TBMDGhostDBXMarkEntriesAsReadRequest) As <SoapElementAttribute("return")> TBMDGhostDBXMarkEntriesAsReadResponse
            Return CType(Me.Invoke("GhostDBXMarkEntriesAsRead", New Object() {Request})(0), TBMDGhostDBXMarkEntriesAsReadResponse)
        End Function

        ''' <summary>
        ''' The server may take a while to answer. The calling thread stays blocked for the whole
        ''' call, up to Timeout, because every wrapper here is synchronous.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostStartVALNENEX55Stapel", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostStartVALNENEX55Stapel(ByVal Request As TBMDGhostStartVALNENEX55StapelRequest) As <SoapElementAttribute("return")> TBMDGhostStartVALNENEX55StapelResponse
            Return CType(Me.Invoke("GhostStartVALNENEX55Stapel", New Object() {Request})(0), TBMDGhostStartVALNENEX55StapelResponse)
        End Function

        ''' <summary>
        ''' Like every operation after Login, this one fails on the server side, not in this client,
        ''' if the session header is missing or stale. The client sends whatever the field holds.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostNTCSAutoverbuchen", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostNTCSAutoverbuchen(ByVal Request As TBMDGhostNTCSAutoverbuchenRequest) As <SoapElementAttribute("return")> TBMDGhostNTCSAutoverbuchenResponse
            Return CType(Me.Invoke("GhostNTCSAutoverbuchen", New Object() {Request})(0), TBMDGhostNTCSAutoverbuchenResponse)
        End Function

        ''' <summary>
        ''' The operation name and both type names match exactly, apart from the Request and
        ''' Response suffixes.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostSetZahlungen", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostSetZahlungen(ByVal Request As TBMDGhostSetZahlungenRequest) As <SoapElementAttribute("return")> TBMDGhostSetZahlungenResponse
            Return CType(Me.Invoke("GhostSetZahlungen", New Object() {Request})(0), TBMDGhostSetZahlungenResponse)
        End Function

        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostGetZahlungsplanChanges", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostGetZahlungsplanChanges(ByVal Request As TBMDGhostGetZahlungsplanChangesRequest) As <SoapElementAttribute("return")> TBMDGhostGetZahlungsplanChangesResponse
            Return CType(Me.Invoke("GhostGetZahlungsplanChanges", New Object() {Request})(0), TBMDGhostGetZahlungsplanChangesResponse)
        End Function

        ''' <summary>
        ''' This operation has its own request and response types and shares none with
        ''' GhostFinOnlineValues.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostGetFinOnlineMeldungen", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostGetFinOnlineMeldungen(ByVal Request As TBMDGhostGetFinOnlineMeldungenRequest) As <SoapElementAttribute("return")> TBMDGhostGetFinOnlineMeldungenResponse
            Return CType(Me.Invoke("GhostGetFinOnlineMeldungen", New Object() {Request})(0), TBMDGhostGetFinOnlineMeldungenResponse)
        End Function

        ''' <summary>
        ''' The request and response types are named TTallaRioateAdresseRequest and
        ''' TTallaRioateAdresseResponse. Unlike the other operations, they don't start with TBMD.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostUpdateAdresse", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostUpdateAdresse(ByVal Request As TTallaRioateAdresseRequest) As <SoapElementAttribute("return")> TTallaRioateAdresseResponse
            ' The cast uses the TTallaRioate response type named in the signature. A change to
            ' that type name must be made in both places.
            Return CType(Me.Invoke("GhostUpdateAdresse", New Object() {Request})(0), TTallaRioateAdresseResponse)
        End Function

        ''' <summary>
        ''' This operation uses the same TTallaRioate naming as GhostUpdateAdresse, but each has its
        ''' own request and response pair.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostUpdateVollmacht", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostUpdateVollmacht(ByVal Request As TTallaRioateVollmachtRequest) As <SoapElementAttribute("return")> TTallaRioateVollmachtResponse
            Return CType(Me.Invoke("GhostUpdateVollmacht", New Object() {Request})(0), TTallaRioateVollmachtResponse)
        End Function

        ''' <summary>
        ''' This operation is the last one shown and follows the same pattern: a session header, an
        ''' RPC element named after the method, and a single "return" part.
        ''' </summary>
        <SoapHeaderAttribute("TBMDSOAPSessionValue"),  _
         SoapRpcMethodAttribute("urn:IBMDSOAPGhost#GhostSetVollmachtIstAngemeldet", RequestNamespace:="urn:IBMDSOAPGhost", ResponseNamespace:="urn:IBMDSOAPGhost")>  _
        Public Function GhostSetVollmachtIstAngemeldet(ByVal Request As TBMDGhostSetVollmachtIstAngemeldetRequest) As <SoapElementAttribute("return")> TBMDGhostSetVollmachtIstAngemeldetResponse
            ' The reply is deserialized into TBMDGhostSetVollmachtIstAngemeldetResponse and passed
            ' back unchanged. Any status it contains is left for the caller to check.
            Return CType(Me.Invoke("GhostSetVollmachtIstAngemeldet", New Object() {Request})(0), TBMDGhostSetVollmachtIstAngemeldetResponse)
        End Function
    End Class
End Namespace

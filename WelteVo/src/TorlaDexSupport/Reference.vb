' Holds the SOAP data types and the WCF client for a support service with three operations.
' updateCheck sends a Customer and returns a status, updateStatus sends a Customer and returns a
' Boolean, and transferLogs sends a Supportdata and returns a Boolean. Each data class keeps its
' values in private backing fields and raises PropertyChanged from every setter. Each public
' client method wraps its argument in a request object and calls the interface implementation,
' which forwards to the ClientBase channel. It then unwraps the response's return member, so
' callers never handle the request and response wrappers.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.ServiceModel

Namespace VALNENEXGhostSupport
    
    ''' <summary>
    ''' Carries the caller's identity and version details to updateCheck and updateStatus. SoapType
    ''' fixes the XML namespace used when this type is encoded, so changing it changes what the
    ''' service receives. DebuggerStepThrough makes the debugger step over these members.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://support.example/soap/VALNENEXGhostSupportService"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Customer
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Values live in these backing fields and only the property setters raise PropertyChanged,
        ''' so code in the class that writes a field directly sends no notification.
        ''' </summary>
        Private appIDField As String
        
        Private licenseField As String
        
        Private appVersionField As String
        
        Private dBVersionField As String
        
        Private nTCSSOAPVersionField As String
        
        Private messageField As String
        
        Private eMailAdminField As String
        
        Private errorInfoField As String
        
        ''' <summary>
        ''' This is the only numeric field in the class. TCount, SVSCount and ActiveLicences are
        ''' strings, so callers must format and parse them as text.
        ''' </summary>
        Private licenseCountField As Integer
        
        Private tListField As String
        
        Private tCountField As String
        
        Private activeLicencesField As String
        
        Private sVSCountField As String
        
        '''<remarks/>
        Public Property AppID() As String
            Get
                Return Me.appIDField
            End Get
            Set
                Me.appIDField = value
                ' The string passed must equal the property name exactly, because listeners look
                ' properties up by it. Renaming one without the other silently stops updates for
                ' that property.
                Me.RaisePropertyChanged("AppID")
            End Set
        End Property
        
        '''<remarks/>
        Public Property License() As String
            Get
                Return Me.licenseField
            End Get
            Set
                Me.licenseField = value
                Me.RaisePropertyChanged("License")
            End Set
        End Property
        
        '''<remarks/>
        Public Property AppVersion() As String
            Get
                Return Me.appVersionField
            End Get
            Set
                Me.appVersionField = value
                Me.RaisePropertyChanged("AppVersion")
            End Set
        End Property
        
        '''<remarks/>
        Public Property DBVersion() As String
            Get
                Return Me.dBVersionField
            End Get
            Set
                Me.dBVersionField = value
                Me.RaisePropertyChanged("DBVersion")
            End Set
        End Property
        
        '''<remarks/>
        Public Property NTCSSOAPVersion() As String
            Get
                Return Me.nTCSSOAPVersionField
            End Get
            Set
                Me.nTCSSOAPVersionField = value
                Me.RaisePropertyChanged("NTCSSOAPVersion")
            End Set
        End Property
        
        '''<remarks/>
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
                Me.RaisePropertyChanged("Message")
            End Set
        End Property
        
        '''<remarks/>
        Public Property eMailAdmin() As String
            Get
                Return Me.eMailAdminField
            End Get
            Set
                Me.eMailAdminField = value
                Me.RaisePropertyChanged("eMailAdmin")
            End Set
        End Property
        
        '''<remarks/>
        Public Property ErrorInfo() As String
            Get
                Return Me.errorInfoField
            End Get
            Set
                Me.errorInfoField = value
                Me.RaisePropertyChanged("ErrorInfo")
            End Set
        End Property
        
        '''<remarks/>
        Public Property LicenseCount() As Integer
            Get
                Return Me.licenseCountField
            End Get
            Set
                ' An Integer cannot be Nothing, so an unset LicenseCount still carries 0, while
                ' unset string fields stay Nothing.
                Me.licenseCountField = value
                Me.RaisePropertyChanged("LicenseCount")
            End Set
        End Property
        
        '''<remarks/>
        Public Property TList() As String
            Get
                Return Me.tListField
            End Get
            Set
                Me.tListField = value
                Me.RaisePropertyChanged("TList")
            End Set
        End Property
        
        '''<remarks/>
        Public Property TCount() As String
            Get
                Return Me.tCountField
            End Get
            Set
                Me.tCountField = value
                Me.RaisePropertyChanged("TCount")
            End Set
        End Property
        
        '''<remarks/>
        Public Property ActiveLicences() As String
            Get
                Return Me.activeLicencesField
            End Get
            Set
                Me.activeLicencesField = value
                Me.RaisePropertyChanged("ActiveLicences")
            End Set
        End Property
        
        '''<remarks/>
        Public Property SVSCount() As String
            Get
                Return Me.sVSCountField
            End Get
            Set
                Me.sVSCountField = value
                Me.RaisePropertyChanged("SVSCount")
            End Set
        End Property
        
        ''' <summary>
        ''' Raising an event with no handlers attached does nothing in Visual Basic, so the setters
        ''' also work on objects nobody observes. XmlSerializer fills public properties, so
        ''' deserializing raises this event once per value read.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected, so subclasses can announce changes too; each call builds a fresh event args
        ''' object.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://support.example/soap/VALNENEXGhostSupportService"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Supportdata
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' The payload for transferLogs; together with CustID and FileID it makes up the whole
        ''' message, and all three are plain strings with no checks here.
        ''' </summary>
        Private zipb64Field As String
        
        Private custIDField As String
        
        Private fileIDField As String
        
        '''<remarks/>
        Public Property zipb64() As String
            Get
                Return Me.zipb64Field
            End Get
            Set
                Me.zipb64Field = value
                ' The event name keeps the lowercase spelling of zipb64; it must match the
                ' property name exactly.
                Me.RaisePropertyChanged("zipb64")
            End Set
        End Property
        
        '''<remarks/>
        Public Property CustID() As String
            Get
                Return Me.custIDField
            End Get
            Set
                Me.custIDField = value
                Me.RaisePropertyChanged("CustID")
            End Set
        End Property
        
        '''<remarks/>
        Public Property FileID() As String
            Get
                Return Me.fileIDField
            End Get
            Set
                Me.fileIDField = value
                Me.RaisePropertyChanged("FileID")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://support.example/soap/VALNENEXGhostSupportService"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class status
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' The reply type of updateCheck. Filename, Check, Statuscode and FeatureLicence are all
        ''' strings, so callers compare or parse them as text.
        ''' </summary>
        Private filenameField As String
        
        ''' <summary>
        ''' AppVersion, DBVersion and NTCSSOAPVersion share names and types with the Customer
        ''' properties but are separate fields, so any copying between the two classes is done by
        ''' hand.
        ''' </summary>
        Private appVersionField As String
        
        Private dBVersionField As String
        
        Private nTCSSOAPVersionField As String
        
        Private checkField As String
        
        Private statuscodeField As String
        
        Private featureLicenceField As String
        
        '''<remarks/>
        Public Property Filename() As String
            Get
                Return Me.filenameField
            End Get
            Set
                Me.filenameField = value
                ' The same name-matching rule as in Customer applies to every setter of this
                ' class.
                Me.RaisePropertyChanged("Filename")
            End Set
        End Property
        
        '''<remarks/>
        Public Property AppVersion() As String
            Get
                Return Me.appVersionField
            End Get
            Set
                Me.appVersionField = value
                Me.RaisePropertyChanged("AppVersion")
            End Set
        End Property
        
        '''<remarks/>
        Public Property DBVersion() As String
            Get
                Return Me.dBVersionField
            End Get
            Set
                Me.dBVersionField = value
                Me.RaisePropertyChanged("DBVersion")
            End Set
        End Property
        
        '''<remarks/>
        Public Property NTCSSOAPVersion() As String
            Get
                Return Me.nTCSSOAPVersionField
            End Get
            Set
                Me.nTCSSOAPVersionField = value
                Me.RaisePropertyChanged("NTCSSOAPVersion")
            End Set
        End Property
        
        '''<remarks/>
        Public Property Check() As String
            Get
                Return Me.checkField
            End Get
            Set
                Me.checkField = value
                Me.RaisePropertyChanged("Check")
            End Set
        End Property
        
        '''<remarks/>
        Public Property Statuscode() As String
            Get
                Return Me.statuscodeField
            End Get
            Set
                Me.statuscodeField = value
                Me.RaisePropertyChanged("Statuscode")
            End Set
        End Property
        
        '''<remarks/>
        Public Property FeatureLicence() As String
            Get
                Return Me.featureLicenceField
            End Get
            Set
                Me.featureLicenceField = value
                Me.RaisePropertyChanged("FeatureLicence")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' ClientBase owns the channel and its lifetime. Close or abort an instance after use, and note
    ''' that a channel that has faulted cannot make further calls.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class VALNENEXGhostSupportServicePortTypeClient
        Inherits System.ServiceModel.ClientBase(Of ZenvaTor.VALNENEXGhostSupport.VALNENEXGhostSupportServicePortType)
        Implements ZenvaTor.VALNENEXGhostSupport.VALNENEXGhostSupportServicePortType
        
        ''' <summary>
        ''' Uses the one endpoint configured for this contract in the application configuration;
        ''' ClientBase throws if there is none or more than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Picks an endpoint from configuration by its name.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Keeps the named endpoint's binding but replaces its address with the given URI string.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' The same as the string form, but takes a ready EndpointAddress, which can also carry
        ''' identity and headers.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file, because both the binding and the address are supplied in
        ''' code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function VALNENEXGhostSupport_VALNENEXGhostSupportServicePortType_updateCheck(ByVal request As ZenvaTor.VALNENEXGhostSupport.updateCheckRequest) As ZenvaTor.VALNENEXGhostSupport.updateCheckResponse Implements ZenvaTor.VALNENEXGhostSupport.VALNENEXGhostSupportServicePortType.updateCheck
            ' EditorBrowsable Advanced hides this from IntelliSense. It implements the interface
            ' member under a longer name, so the simpler public updateCheck below can take the
            ' bare Customer. The channel performs the SOAP call synchronously, and communication
            ' errors and faults surface as exceptions from here.
            Return MyBase.Channel.updateCheck(request)
        End Function
        
        ''' <summary>
        ''' Wraps the Customer in an updateCheckRequest. The cast to the port type is needed because
        ''' the class exposes the interface member only under its longer name, so Me.updateCheck
        ''' would not accept the request object.
        ''' </summary>
        Public Function updateCheck(ByVal soapObjects As ZenvaTor.VALNENEXGhostSupport.Customer) As ZenvaTor.VALNENEXGhostSupport.status
            Dim inValue As ZenvaTor.VALNENEXGhostSupport.updateCheckRequest = New ZenvaTor.VALNENEXGhostSupport.updateCheckRequest()
            inValue.soapObjects = soapObjects
            Dim retVal As ZenvaTor.VALNENEXGhostSupport.updateCheckResponse = CType(Me,ZenvaTor.VALNENEXGhostSupport.VALNENEXGhostSupportServicePortType).updateCheck(inValue)
            ' The caller gets the status object the response carries, not the wrapper.
            Return retVal.[return]
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function VALNENEXGhostSupport_VALNENEXGhostSupportServicePortType_updateStatus(ByVal request As ZenvaTor.VALNENEXGhostSupport.updateStatusRequest) As ZenvaTor.VALNENEXGhostSupport.updateStatusResponse Implements ZenvaTor.VALNENEXGhostSupport.VALNENEXGhostSupportServicePortType.updateStatus
            ' Mirrors the updateCheck forwarding: the channel makes the call and returns the
            ' response wrapper unchanged.
            Return MyBase.Channel.updateStatus(request)
        End Function
        
        ''' <summary>
        ''' Follows the same wrap, cast and unwrap sequence as updateCheck, with the same Customer
        ''' type, but the reply is only the service's Boolean.
        ''' </summary>
        Public Function updateStatus(ByVal soapObjects As ZenvaTor.VALNENEXGhostSupport.Customer) As Boolean
            Dim inValue As ZenvaTor.VALNENEXGhostSupport.updateStatusRequest = New ZenvaTor.VALNENEXGhostSupport.updateStatusRequest()
            inValue.soapObjects = soapObjects
            Dim retVal As ZenvaTor.VALNENEXGhostSupport.updateStatusResponse = CType(Me,ZenvaTor.VALNENEXGhostSupport.VALNENEXGhostSupportServicePortType).updateStatus(inValue)
            Return retVal.[return]
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function VALNENEXGhostSupport_VALNENEXGhostSupportServicePortType_transferLogs(ByVal request As ZenvaTor.VALNENEXGhostSupport.transferLogsRequest) As ZenvaTor.VALNENEXGhostSupport.transferLogsResponse Implements ZenvaTor.VALNENEXGhostSupport.VALNENEXGhostSupportServicePortType.transferLogs
            ' Forwards to the channel like the other two operations, so the whole upload happens
            ' within this call.
            Return MyBase.Channel.transferLogs(request)
        End Function
        
        ''' <summary>
        ''' Sends one Supportdata per call as a single request, so its size is bounded by the
        ''' binding's message size limits.
        ''' </summary>
        Public Function transferLogs(ByVal soapObjects As ZenvaTor.VALNENEXGhostSupport.Supportdata) As Boolean
            Dim inValue As ZenvaTor.VALNENEXGhostSupport.transferLogsRequest = New ZenvaTor.VALNENEXGhostSupport.transferLogsRequest()
            inValue.soapObjects = soapObjects
            Dim retVal As ZenvaTor.VALNENEXGhostSupport.transferLogsResponse = CType(Me,ZenvaTor.VALNENEXGhostSupport.VALNENEXGhostSupportServicePortType).transferLogs(inValue)
            ' The Boolean comes straight from the service, and false is not turned into an
            ' exception here, so callers must check it.
            Return retVal.[return]
        End Function
    End Class
End Namespace

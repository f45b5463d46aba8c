' Defines the data contracts and completion-event payloads for calls to a SOAP web service. The
' attributed classes are plain property bags that XmlSerializer turns into and out of XML in one
' shared namespace. Lohnzettel holds an array of LohnzettelData rows, the Vollmacht request and
' response types each form a three-level inheritance chain, and BusyTask wraps a TaskState2. Each
' CompletedEventArgs class carries the outcome of one asynchronous call: it keeps the raw results
' array and exposes element 0, typed, through Result, which first rethrows any error or
' cancellation. No setter validates anything, so every range and consistency rule belongs to the
' calling code and the service.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace PelnoLia

    ''' <summary>
    ''' A record of five strings plus an array of LohnzettelData rows. XmlSerializer maps each
    ''' public read/write property to an element with exactly the property's name, qualified by the
    ''' XmlType namespace. Renaming a property, or changing its case, therefore changes the XML
    ''' contract. Serializable makes binary formatters store the private fields instead, so renaming
    ''' those fields breaks any data persisted that way. DebuggerStepThrough makes the debugger skip
    ''' these accessors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://solnedex.net/bmdghost")>  _
    Public Class Lohnzettel

        ''' <summary>
        ''' The string fields start as Nothing. XmlSerializer leaves out a Nothing string when
        ''' writing, and an element missing from incoming XML leaves its field Nothing rather than
        ''' an empty string. Readers should test for both.
        ''' </summary>
        Private zEITRAUMField As String

        Private aRTField As String

        Private aRBNEHMER_SOZ_STELLUNGField As String

        Private aRBNEHMER_BESCHAEFTField As String

        Private aUSZSTELLE_NAMEField As String

        ''' <summary>
        ''' This array is Nothing until it is set. XmlSerializer writes it as a Data wrapper element
        ''' holding one LohnzettelData element per item, so code that loops over Data must handle
        ''' Nothing as well as a zero-length array.
        ''' </summary>
        Private dataField() As LohnzettelData

        Public Property ZEITRAUM() As String
            Get
                Return Me.zEITRAUMField
            End Get
            Set
                Me.zEITRAUMField = value
            End Set
        End Property

        Public Property ART() As String
            Get
                Return Me.aRTField
            End Get
            Set
                Me.aRTField = value
            End Set
        End Property

        Public Property ARBNEHMER_SOZ_STELLUNG() As String
            Get
                Return Me.aRBNEHMER_SOZ_STELLUNGField
            End Get
            Set
                Me.aRBNEHMER_SOZ_STELLUNGField = value
            End Set
        End Property

        Public Property ARBNEHMER_BESCHAEFT() As String
            Get
                Return Me.aRBNEHMER_BESCHAEFTField
            End Get
            Set
                Me.aRBNEHMER_BESCHAEFTField = value
            End Set
        End Property

        Public Property AUSZSTELLE_NAME() As String
            Get
                Return Me.aUSZSTELLE_NAMEField
            End Get
            Set
                Me.aUSZSTELLE_NAMEField = value
            End Set
        End Property

        ''' <summary>
        ''' The getter hands out the stored array itself and the setter keeps the caller's array,
        ''' with no copy either way. Changing an element through either reference changes this
        ''' Lohnzettel.
        ''' </summary>
        Public Property Data() As LohnzettelData()
            Get
                Return Me.dataField
            End Get
            Set
                Me.dataField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One row of a Lohnzettel, holding three strings and no behaviour. It uses the same XML
    ''' namespace as Lohnzettel, so rows keep the namespace of the record they belong to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://solnedex.net/bmdghost")>  _
    Public Class LohnzettelData

        Private legendeField As String

        Private kzField As String

        Private betragField As String

        Public Property Legende() As String
            Get
                Return Me.legendeField
            End Get
            Set
                Me.legendeField = value
            End Set
        End Property

        Public Property KZ() As String
            Get
                Return Me.kzField
            End Get
            Set
                Me.kzField = value
            End Set
        End Property

        ''' <summary>
        ''' Betrag is text, not a number, so no number format is imposed at this level. Code that
        ''' does arithmetic with it must parse it itself and decide what to do with text that does
        ''' not parse.
        ''' </summary>
        Public Property Betrag() As String
            Get
                Return Me.betragField
            End Get
            Set
                Me.betragField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Base of the request chain. The two XmlInclude attributes let XmlSerializer accept a
    ''' VollmachtRequest2 or VollmachtRequest3 wherever VollmachtRequest is the declared type,
    ''' marking the real type with xsi:type. A new subclass must be listed here too, or serializing
    ''' it through a base-typed member throws InvalidOperationException. For a derived instance,
    ''' XmlSerializer writes these base properties before the ones added in the subclass.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(VollmachtRequest2)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(VollmachtRequest3)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://solnedex.net/bmdghost")>  _
    Public Class VollmachtRequest

        Private fASteuerNummerField As String

        ''' <summary>
        ''' The Long, Integer and Boolean fields start at 0 or False. With no companion Specified
        ''' members, XmlSerializer always writes them, so the receiving side cannot tell an unset
        ''' value from an explicit 0 or False.
        ''' </summary>
        Private firmaField As Long

        Private p90aBAOField As Boolean

        Private steuernField As Boolean

        Private zustellvollmachtField As Boolean

        Private geldvollmachtField As Boolean

        ''' <summary>
        ''' Quote_Ab and Quote_Bis are independent Integers with no ordering or range check. For
        ''' example, Quote_Ab = 50 with Quote_Bis = 20 is stored and sent unchanged, so any rule
        ''' linking them must be enforced elsewhere.
        ''' </summary>
        Private quote_AbField As Integer

        Private quote_BisField As Integer

        ''' <summary>
        ''' ZustellAdrID and ZustellAdresse are set separately, and nothing here keeps the numeric
        ''' ID and the address text consistent with each other.
        ''' </summary>
        Private zustellAdrIDField As Integer

        Private zustellAdresseField As String

        Private vollmacht_alleiniger_VertreterField As Boolean

        Private ruecklegung_VollmachtenField As Boolean

        ''' <summary>
        ''' Each identifier here pairs a String ID with a Long number (PersonenID with PerFirmenNr,
        ''' and ZustMitarbeiterID_Bescheidzustellung with ZustMitarbeiterFirmenNr). Setting one half
        ''' does not touch the other.
        ''' </summary>
        Private personenIDField As String

        Private perFirmenNrField As Long

        Private zustMitarbeiterID_BescheidzustellungField As String

        Private zustMitarbeiterFirmenNrField As Long

        Public Property FASteuerNummer() As String
            Get
                Return Me.fASteuerNummerField
            End Get
            Set
                Me.fASteuerNummerField = value
            End Set
        End Property

        ''' <summary>
        ''' Firma is a Long, unlike the Integer quote and address fields. Values beyond the Integer
        ''' range can pass through, so code copying it into an Integer can overflow.
        ''' </summary>
        Public Property Firma() As Long
            Get
                Return Me.firmaField
            End Get
            Set
                Me.firmaField = value
            End Set
        End Property

        Public Property P90aBAO() As Boolean
            Get
                Return Me.p90aBAOField
            End Get
            Set
                Me.p90aBAOField = value
            End Set
        End Property

        Public Property Steuern() As Boolean
            Get
                Return Me.steuernField
            End Get
            Set
                Me.steuernField = value
            End Set
        End Property

        Public Property Zustellvollmacht() As Boolean
            Get
                Return Me.zustellvollmachtField
            End Get
            Set
                Me.zustellvollmachtField = value
            End Set
        End Property

        Public Property Geldvollmacht() As Boolean
            Get
                Return Me.geldvollmachtField
            End Get
            Set
                Me.geldvollmachtField = value
            End Set
        End Property

        Public Property Quote_Ab() As Integer
            Get
                Return Me.quote_AbField
            End Get
            Set
                Me.quote_AbField = value
            End Set
        End Property

        Public Property Quote_Bis() As Integer
            Get
                Return Me.quote_BisField
            End Get
            Set
                Me.quote_BisField = value
            End Set
        End Property

        Public Property ZustellAdrID() As Integer
            Get
                Return Me.zustellAdrIDField
            End Get
            Set
                Me.zustellAdrIDField = value
            End Set
        End Property

        Public Property ZustellAdresse() As String
            Get
                Return Me.zustellAdresseField
            End Get
            Set
                Me.zustellAdresseField = value
            End Set
        End Property

        Public Property Vollmacht_alleiniger_Vertreter() As Boolean
            Get
                Return Me.vollmacht_alleiniger_VertreterField
            End Get
            Set
                Me.vollmacht_alleiniger_VertreterField = value
            End Set
        End Property

        Public Property Ruecklegung_Vollmachten() As Boolean
            Get
                Return Me.ruecklegung_VollmachtenField
            End Get
            Set
                Me.ruecklegung_VollmachtenField = value
            End Set
        End Property

        Public Property PersonenID() As String
            Get
                Return Me.personenIDField
            End Get
            Set
                Me.personenIDField = value
            End Set
        End Property

        Public Property PerFirmenNr() As Long
            Get
                Return Me.perFirmenNrField
            End Get
            Set
                Me.perFirmenNrField = value
            End Set
        End Property

        Public Property ZustMitarbeiterID_Bescheidzustellung() As String
            Get
                Return Me.zustMitarbeiterID_BescheidzustellungField
            End Get
            Set
                Me.zustMitarbeiterID_BescheidzustellungField = value
            End Set
        End Property

        Public Property ZustMitarbeiterFirmenNr() As Long
            Get
                Return Me.zustMitarbeiterFirmenNrField
            End Get
            Set
                Me.zustMitarbeiterFirmenNrField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds one Boolean to VollmachtRequest. Its own XmlInclude of VollmachtRequest3 lets a member
    ''' declared as VollmachtRequest2 also carry the deeper type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(VollmachtRequest3)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://solnedex.net/bmdghost")>  _
    Public Class VollmachtRequest2
        Inherits VollmachtRequest

        Private quote_zuruecknehmenField As Boolean

        ''' <summary>
        ''' Like the inherited Booleans, this defaults to False and is always written, so leaving it
        ''' unset sends an explicit False.
        ''' </summary>
        Public Property Quote_zuruecknehmen() As Boolean
            Get
                Return Me.quote_zuruecknehmenField
            End Get
            Set
                Me.quote_zuruecknehmenField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Deepest request level. It adds ZustellAdrIDFinOn as a Long while still inheriting the
    ''' Integer ZustellAdrID, so an instance carries both IDs and each must be filled on its own.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://solnedex.net/bmdghost")>  _
    Public Class VollmachtRequest3
        Inherits VollmachtRequest2

        Private zustellAdrIDFinOnField As Long

        Public Property ZustellAdrIDFinOn() As Long
            Get
                Return Me.zustellAdrIDFinOnField
            End Get
            Set
                Me.zustellAdrIDFinOnField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Base of the response chain. It is not derived from VollmachtRequest, although nine of its
    ''' properties repeat request properties with the same names and types (FASteuerNummer, the four
    ''' Booleans, both quotes, ZustellAdrID and ZustellAdresse). Moving values between a request and
    ''' a response therefore means copying property by property. The XmlInclude attributes let a
    ''' VollmachtResponse-typed value arrive as VollmachtResponse2 or VollmachtResponse3.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(VollmachtResponse2)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(VollmachtResponse3)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://solnedex.net/bmdghost")>  _
    Public Class VollmachtResponse

        ''' <summary>
        ''' This defaults to False, so a response built locally without setting it, or read from XML
        ''' that lacks the element, reads as unsuccessful.
        ''' </summary>
        Private successField As Boolean

        Private nameField As String

        Private anschriftField As String

        Private ortField As String

        Private fASteuerNummerField As String

        Private bereichField As String

        Private teamField As String

        Private uIDNummerField As String

        Private p90aBAOField As Boolean

        Private steuernField As Boolean

        Private zustellvollmachtField As Boolean

        Private geldvollmachtField As Boolean

        Private quote_AbField As Integer

        Private quote_BisField As Integer

        Private zustellAdrIDField As Integer

        Private zustellAdresseField As String

        ''' <summary>
        ''' The lowercase property name is the XML element name, so success must keep this exact
        ''' spelling to match the contract.
        ''' </summary>
        Public Property success() As Boolean
            Get
                Return Me.successField
            End Get
            Set
                Me.successField = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property

        Public Property Anschrift() As String
            Get
                Return Me.anschriftField
            End Get
            Set
                Me.anschriftField = value
            End Set
        End Property

        Public Property Ort() As String
            Get
                Return Me.ortField
            End Get
            Set
                Me.ortField = value
            End Set
        End Property

        Public Property FASteuerNummer() As String
            Get
                Return Me.fASteuerNummerField
            End Get
            Set
                Me.fASteuerNummerField = value
            End Set
        End Property

        Public Property Bereich() As String
            Get
                Return Me.bereichField
            End Get
            Set
                Me.bereichField = value
            End Set
        End Property

        Public Property Team() As String
            Get
                Return Me.teamField
            End Get
            Set
                Me.teamField = value
            End Set
        End Property

        Public Property UIDNummer() As String
            Get
                Return Me.uIDNummerField
            End Get
            Set
                Me.uIDNummerField = value
            End Set
        End Property

        Public Property P90aBAO() As Boolean
            Get
                Return Me.p90aBAOField
            End Get
            Set
                Me.p90aBAOField = value
            End Set
        End Property

        Public Property Steuern() As Boolean
            Get
                Return Me.steuernField
            End Get
            Set
                Me.steuernField = value
            End Set
        End Property

        Public Property Zustellvollmacht() As Boolean
            Get
                Return Me.zustellvollmachtField
            End Get
            Set
                Me.zustellvollmachtField = value
            End Set
        End Property

        Public Property Geldvollmacht() As Boolean
            Get
                Return Me.geldvollmachtField
            End Get
            Set
                Me.geldvollmachtField = value
            End Set
        End Property

        Public Property Quote_Ab() As Integer
            Get
                Return Me.quote_AbField
            End Get
            Set
                Me.quote_AbField = value
            End Set
        End Property

        Public Property Quote_Bis() As Integer
            Get
                Return Me.quote_BisField
            End Get
            Set
                Me.quote_BisField = value
            End Set
        End Property

        Public Property ZustellAdrID() As Integer
            Get
                Return Me.zustellAdrIDField
            End Get
            Set
                Me.zustellAdrIDField = value
            End Set
        End Property

        Public Property ZustellAdresse() As String
            Get
                Return Me.zustellAdresseField
            End Get
            Set
                Me.zustellAdresseField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds the string FinOnNachricht to VollmachtResponse. That string is Nothing when absent, and
    ''' its XmlInclude lets a VollmachtResponse2-typed value hold a VollmachtResponse3.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(VollmachtResponse3)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://solnedex.net/bmdghost")>  _
    Public Class VollmachtResponse2
        Inherits VollmachtResponse

        Private finOnNachrichtField As String

        Public Property FinOnNachricht() As String
            Get
                Return Me.finOnNachrichtField
            End Get
            Set
                Me.finOnNachrichtField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Mirrors VollmachtRequest3 on the response side. It adds a Long ZustellAdrIDFinOn next to the
    ''' inherited Integer ZustellAdrID, so callers test with TypeOf before reading the extra ID.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://solnedex.net/bmdghost")>  _
    Public Class VollmachtResponse3
        Inherits VollmachtResponse2

        Private zustellAdrIDFinOnField As Long

        Public Property ZustellAdrIDFinOn() As Long
            Get
                Return Me.zustellAdrIDFinOnField
            End Get
            Set
                Me.zustellAdrIDFinOnField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds a task's state, progress and error code. The XmlInclude of TaskState2 lets any value
    ''' declared as TaskState arrive as a TaskState2 that also carries ErrorDescription.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(TaskState2)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://solnedex.net/bmdghost")>  _
    Public Class TaskState

        ''' <summary>
        ''' Enum values are written and read by member name, and an unset field holds the enum's
        ''' zero value.
        ''' </summary>
        Private stateField As TaskStates

        ''' <summary>
        ''' Progress is a plain Integer with no range enforced here. Any scale, such as 0 to 100, is
        ''' only what the service sends.
        ''' </summary>
        Private progressField As Integer

        Private errorCodeField As TaskErrors

        Public Property State() As TaskStates
            Get
                Return Me.stateField
            End Get
            Set
                Me.stateField = value
            End Set
        End Property

        Public Property Progress() As Integer
            Get
                Return Me.progressField
            End Get
            Set
                Me.progressField = value
            End Set
        End Property

        Public Property ErrorCode() As TaskErrors
            Get
                Return Me.errorCodeField
            End Get
            Set
                Me.errorCodeField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Extends TaskState with a text description alongside the ErrorCode enum. The description is
    ''' Nothing when the element is absent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://solnedex.net/bmdghost")>  _
    Public Class TaskState2
        Inherits TaskState

        Private errorDescriptionField As String

        Public Property ErrorDescription() As String
            Get
                Return Me.errorDescriptionField
            End Get
            Set
                Me.errorDescriptionField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Pairs a task type string with its state. Because State is declared as TaskState2 rather than
    ''' TaskState, ErrorDescription can be read without a cast, but State is Nothing until set or
    ''' when its element is missing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://solnedex.net/bmdghost")>  _
    Public Class BusyTask

        Private taskTypeField As String

        Private stateField As TaskState2

        Public Property TaskType() As String
            Get
                Return Me.taskTypeField
            End Get
            Set
                Me.taskTypeField = value
            End Set
        End Property

        Public Property State() As TaskState2
            Get
                Return Me.stateField
            End Get
            Set
                Me.stateField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Carries the outcome of one asynchronous call whose single return value is a Long. The base
    ''' AsyncCompletedEventArgs exposes Error, Cancelled and UserState, while this class adds the
    ''' typed Result. Every CompletedEventArgs class below follows this same pattern and differs
    ''' only in the type Result converts to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class WeBeKu_BeschaeftigtenstandCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' This keeps the results array by reference, as passed in. Only element 0 is ever read.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' The constructor is Friend, so only code in the same assembly creates these. Exception,
        ''' cancellation and user state go straight to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Reading Result on a failed or cancelled call throws. Handlers should check Error and
        ''' Cancelled first when they want to avoid exceptions.
        ''' </summary>
        Public ReadOnly Property Result() As Long
            Get
                ' This throws TargetInvocationException, with Error as the inner exception, when
                ' Error is set, and InvalidOperationException when Cancelled is True. Because the
                ' check runs before the array is touched, a failed call may pass Nothing for
                ' results without causing a NullReferenceException here.
                Me.RaiseExceptionIfNecessary
                ' CType on an Object uses Visual Basic runtime conversion. A boxed Long or Integer
                ' 5 becomes 5L, Nothing becomes 0 (indistinguishable from a real 0), an
                ' incompatible value throws InvalidCastException, and an empty array throws
                ' IndexOutOfRangeException.
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, with a Long result. A Nothing element again reads as 0 rather than failing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class WeBeKu_BeitragskontoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, but Result is a DataSet. For this reference type CType returns the stored
    ''' object itself, so a Nothing element gives Nothing and callers must check before reading
    ''' tables.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getWeBeKuBeitragskontoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' Any object in element 0 that is not a DataSet makes this cast throw
                ' InvalidCastException.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same DataSet pattern as the previous class, with an identical cast and identical handling of
    ''' Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getWeBeKuBeitragskontoVonBisCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, with a Long result. A missing value reads as 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LohnzettelAbfrageCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, with a Boolean result. A Nothing element converts to False, so a missing value
    ''' looks the same as an explicit False.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class enableTaskprocessingCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, with a Long result where Nothing becomes 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UebertragungsantragCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, with an array of Lohnzettel as the result. The array is returned as stored, so
    ''' it may be Nothing, and each element's Data array may itself be Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getLohnzettelCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Lohnzettel()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Lohnzettel())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, with a Long result where Nothing becomes 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class JahreszusammenstellungCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, with a Long result where Nothing becomes 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class readSettingsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, with a String result. Nothing stays Nothing rather than becoming an empty
    ''' string.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getVersionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same String pattern, where a missing value comes back as Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same String pattern, where a missing value comes back as Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getGhostSettingCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, with a Long result where Nothing becomes 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ZahlungsplanCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same DataSet pattern, where the stored instance or Nothing is returned.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getJahreszusammenstellungCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same DataSet pattern, where the stored instance or Nothing is returned.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getAbgabenkontoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same DataSet pattern, where the stored instance or Nothing is returned.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getVMSpiegelCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same DataSet pattern. This class and the next two, for getSaldo2 and getSaldo3, have
    ''' identical bodies and differ only in name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getSaldoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Identical to getSaldoCompletedEventArgs apart from the class name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getSaldo2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Identical to getSaldoCompletedEventArgs apart from the class name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getSaldo3CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, with a Long result where Nothing becomes 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class manuellesAutoverbuchenCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, with a BusyTask result. The BusyTask may be Nothing, and its State may be
    ''' Nothing even when the BusyTask is not.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class IsBusyTaskStateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As BusyTask
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),BusyTask)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, with a TaskState result. Through the XmlInclude on TaskState, the returned
    ''' object may actually be a TaskState2, which a TypeOf check reveals.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getTaskStateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As TaskState
            Get
                Me.RaiseExceptionIfNecessary
                ' This cast checks only that the object is a TaskState. A TaskState2 passes
                ' through unchanged, keeping its ErrorDescription.
                Return CType(Me.results(0),TaskState)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, with the result declared as TaskState2. A Nothing element gives Nothing, and
    ''' any object that is not a TaskState2, including a plain TaskState, throws
    ''' InvalidCastException on the cast.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getTaskState2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As TaskState2
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),TaskState2)
            End Get
        End Property
    End Class

End Namespace

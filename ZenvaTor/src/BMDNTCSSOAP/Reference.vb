Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace BMDNTCSSOAP
    
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDSOAPSession
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' Holds the session text for the SOAP envelope. Because the class derives from SoapHeader,
        ''' an instance is written into the Header element rather than the Body when a proxy method
        ''' is marked to use it. The value is Nothing until assigned.
        ''' </summary>
        Private valueField As String
        
        '''<remarks/>
        Public Property Value() As String
            Get
                ' Returns the stored reference unchanged, with no trimming or validation, so the
                ' value read is exactly what was last assigned or deserialized.
                Return Me.valueField
            End Get
            Set
                ' Any request serialized after this assignment carries the new value; a request
                ' that was already serialized keeps the old one.
                Me.valueField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetFinOnlineMeldungenRequest
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostZahlungObj
        
        ''' <summary>
        ''' Represents one payment entry sent inside TBMDGhostSetZahlungenRequest.Zahlungen. The
        ''' PerFirmenNr and PersonenID pair, a Long followed by a String, also heads
        ''' TBMDGhostCreateDocumentRequest and TTallaRioateVollmachtRequest, so values read from one
        ''' can be copied to the others without conversion.
        ''' </summary>
        Private perFirmenNrField As Long
        
        Private personenIDField As String
        
        ''' <summary>
        ''' This is an Integer, so its range ends at 2,147,483,647. An unset value is sent as 0, and
        ''' the receiver sees that as a real number, not as an absent one.
        ''' </summary>
        Private finanzamtNrField As Integer
        
        ''' <summary>
        ''' This is a String, so leading zeros and separators survive unchanged. By contrast, the
        ''' Integer FinanzamtNr beside it would send a value typed as 0123 as 123.
        ''' </summary>
        Private steuernummerField As String
        
        ''' <summary>
        ''' SWIFT and IBAN are plain strings with no format or checksum test in this class; spaces
        ''' and lower case are sent exactly as assigned.
        ''' </summary>
        Private sWIFTField As String
        
        Private iBANField As String
        
        ''' <summary>
        ''' No DataType is given, so this is written as a full date and time, unlike FristBeginn and
        ''' FristDatum in TBMDGhostCreateFristRequest. A value whose time is 14:30 keeps that time
        ''' in the message.
        ''' </summary>
        Private datumField As Date
        
        ''' <summary>
        ''' This Boolean has no companion Specified member, so it is always written, and False
        ''' cannot be told apart from "not set".
        ''' </summary>
        Private bereitsFaelligField As Boolean
        
        ''' <summary>
        ''' Double stores the nearest binary value, so a decimal amount such as 0.1 is not held
        ''' exactly. For example, 0.1 + 0.2 = 0.3 evaluates to False, so round before comparing or
        ''' displaying.
        ''' </summary>
        Private betragField As Double
        
        ''' <summary>
        ''' The text is sent as given. For the serializer, Nothing and an empty string are different
        ''' values.
        ''' </summary>
        Private textField As String
        
        '''<remarks/>
        Public Property PerFirmenNr() As Long
            Get
                Return Me.perFirmenNrField
            End Get
            Set
                Me.perFirmenNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property PersonenID() As String
            Get
                Return Me.personenIDField
            End Get
            Set
                Me.personenIDField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property FinanzamtNr() As Integer
            Get
                Return Me.finanzamtNrField
            End Get
            Set
                Me.finanzamtNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Steuernummer() As String
            Get
                Return Me.steuernummerField
            End Get
            Set
                Me.steuernummerField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property SWIFT() As String
            Get
                Return Me.sWIFTField
            End Get
            Set
                Me.sWIFTField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IBAN() As String
            Get
                Return Me.iBANField
            End Get
            Set
                Me.iBANField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Datum() As Date
            Get
                Return Me.datumField
            End Get
            Set
                Me.datumField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property BereitsFaellig() As Boolean
            Get
                Return Me.bereitsFaelligField
            End Get
            Set
                Me.bereitsFaelligField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Betrag() As Double
            Get
                Return Me.betragField
            End Get
            Set
                Me.betragField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Text() As String
            Get
                Return Me.textField
            End Get
            Set
                Me.textField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostSetZahlungenRequest
        
        ''' <summary>
        ''' Written as a SOAP-encoded array whose length sets the number of payment items. Nothing
        ''' and a zero-length array are different values, and an element left as Nothing still takes
        ''' up a slot.
        ''' </summary>
        Private zahlungenField() As TBMDGhostZahlungObj
        
        '''<remarks/>
        Public Property Zahlungen() As TBMDGhostZahlungObj()
            Get
                ' Returns the stored array itself, not a copy, so changing an element after
                ' reading it changes what the next serialization sends.
                Return Me.zahlungenField
            End Get
            Set
                ' Keeps the caller's array reference, so later edits to the caller's array are
                ' also visible through this property.
                Me.zahlungenField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetZahlungsplanChangesRequest
        
        ''' <summary>
        ''' Serialized as a dateTime, so the time part is sent as well. Assign the value's .Date
        ''' when only the calendar day is meant.
        ''' </summary>
        Private bescheidDatumField As Date
        
        '''<remarks/>
        Public Property BescheidDatum() As Date
            Get
                Return Me.bescheidDatumField
            End Get
            Set
                Me.bescheidDatumField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostCreateDocumentRequest
        
        ''' <summary>
        ''' PerFirmenNr and PersonenID form one pair, and MitFirmenNr and MitarbeiterID form a
        ''' second pair with the same Long-plus-String shape. Swapping the members of the two pairs
        ''' still compiles, so keep each Long with its own String.
        ''' </summary>
        Private perFirmenNrField As Long
        
        Private personenIDField As String
        
        Private mitFirmenNrField As Long
        
        Private mitarbeiterIDField As String
        
        ''' <summary>
        ''' Holds the attachment, whose BinaryData is sent as base64 text. If this is Nothing, the
        ''' request goes without document content. Only the reference is stored, so the same
        ''' TBMDSOAPBinary can also be held by another request.
        ''' </summary>
        Private dokumentField As TBMDSOAPBinary
        
        ''' <summary>
        ''' Unlike the Nr members typed Long or Integer, this one is a String, so a value such as
        ''' 007 keeps its leading zeros.
        ''' </summary>
        Private dokumentKategorieNrField As String
        
        Private dokumentBetreffField As String
        
        ''' <summary>
        ''' This is an Integer year value and is sent as 0 when unassigned.
        ''' </summary>
        Private dokBezugsjahrField As Integer
        
        ''' <summary>
        ''' PostKz and VersandartNr are bare Integer codes with no enumeration in this class, so any
        ''' Integer compiles, and 0 is sent when a code is left unassigned.
        ''' </summary>
        Private postKzField As Integer
        
        Private versandartNrField As Integer
        
        ''' <summary>
        ''' Long is 64 bits wide, with a maximum of 9,223,372,036,854,775,807, so assigning an
        ''' Integer here widens without loss.
        ''' </summary>
        Private archivNrField As Long
        
        Private postItTextField As String
        
        ''' <summary>
        ''' The same Boolean appears in this request, in TBMDGhostCreateAufgabeRequest2 and in
        ''' TBMDGhostCreateFristRequest, and it is False unless set.
        ''' </summary>
        Private istSVSField As Boolean
        
        '''<remarks/>
        Public Property PerFirmenNr() As Long
            Get
                Return Me.perFirmenNrField
            End Get
            Set
                Me.perFirmenNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property PersonenID() As String
            Get
                Return Me.personenIDField
            End Get
            Set
                Me.personenIDField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property MitFirmenNr() As Long
            Get
                Return Me.mitFirmenNrField
            End Get
            Set
                Me.mitFirmenNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property MitarbeiterID() As String
            Get
                Return Me.mitarbeiterIDField
            End Get
            Set
                Me.mitarbeiterIDField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Dokument() As TBMDSOAPBinary
            Get
                ' Returns the shared TBMDSOAPBinary reference. Changing its BinaryData through
                ' this getter affects every request holding the same object.
                Return Me.dokumentField
            End Get
            Set
                Me.dokumentField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DokumentKategorieNr() As String
            Get
                Return Me.dokumentKategorieNrField
            End Get
            Set
                Me.dokumentKategorieNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DokumentBetreff() As String
            Get
                Return Me.dokumentBetreffField
            End Get
            Set
                Me.dokumentBetreffField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DokBezugsjahr() As Integer
            Get
                Return Me.dokBezugsjahrField
            End Get
            Set
                Me.dokBezugsjahrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property PostKz() As Integer
            Get
                Return Me.postKzField
            End Get
            Set
                Me.postKzField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property VersandartNr() As Integer
            Get
                Return Me.versandartNrField
            End Get
            Set
                Me.versandartNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ArchivNr() As Long
            Get
                Return Me.archivNrField
            End Get
            Set
                Me.archivNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property PostItText() As String
            Get
                Return Me.postItTextField
            End Get
            Set
                Me.postItTextField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IstSVS() As Boolean
            Get
                Return Me.istSVSField
            End Get
            Set
                Me.istSVSField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDSOAPBinary
        
        ''' <summary>
        ''' BinaryName is sent as ordinary text beside the data. The byte array carries no name of
        ''' its own, so this member is the only place a file name or extension travels.
        ''' </summary>
        Private binaryNameField As String
        
        ''' <summary>
        ''' Holds the raw bytes. With the base64Binary data type on the property, every 3 bytes
        ''' become 4 characters. For example, the bytes 1, 2 and 3 are written as AQID, and a
        ''' 3,000-byte file grows to 4,000 characters in the message.
        ''' </summary>
        Private binaryDataField() As Byte
        
        '''<remarks/>
        Public Property BinaryName() As String
            Get
                Return Me.binaryNameField
            End Get
            Set
                Me.binaryNameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.SoapElementAttribute(DataType:="base64Binary")>  _
        Public Property BinaryData() As Byte()
            Get
                ' Returns the stored array, not a copy, so writes into it change the bytes that
                ' the next serialization sends.
                Return Me.binaryDataField
            End Get
            Set
                ' Keeps the caller's array reference. Filling that array after this assignment,
                ' but before the request is serialized, still changes the bytes that are sent.
                Me.binaryDataField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostNTCSAutoverbuchenRequest
        
        ''' <summary>
        ''' This is the same String-typed FASteuerNr as in TBMDGhostGetPersonBySteuerNrRequest, so
        ''' both keep separators and leading zeros exactly as typed.
        ''' </summary>
        Private fASteuerNrField As String
        
        ''' <summary>
        ''' Only the name is passed, as text. Unlike the Dokument members that use TBMDSOAPBinary,
        ''' no bytes of the file travel with this request.
        ''' </summary>
        Private buerfFilenameField As String
        
        ''' <summary>
        ''' Serialized as a dateTime, so the time of the assigned Date is sent along with the day.
        ''' </summary>
        Private stichtagField As Date
        
        '''<remarks/>
        Public Property FASteuerNr() As String
            Get
                Return Me.fASteuerNrField
            End Get
            Set
                Me.fASteuerNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property BuerfFilename() As String
            Get
                Return Me.buerfFilenameField
            End Get
            Set
                Me.buerfFilenameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Stichtag() As Date
            Get
                Return Me.stichtagField
            End Get
            Set
                Me.stichtagField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetBMD55PathesRequest
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TTallaRioateVollmachtRequest
        
        ''' <summary>
        ''' Five Boolean flags follow this pair, and each is sent on every request. A caller that
        ''' means to change one flag must still set the other four, or they go out as False.
        ''' </summary>
        Private perFirmenNrField As Long
        
        Private personenIDField As String
        
        Private hatSteuernField As Boolean
        
        Private hatAktenEinsichtField As Boolean
        
        Private hatGeldvollmachtField As Boolean
        
        Private hatZustellvollmachtField As Boolean
        
        ''' <summary>
        ''' This is the same flag as IstAngemeldet in TBMDGhostSetVollmachtIstAngemeldetRequest.
        ''' That request sends it beside a member named FirmenNr instead of PerFirmenNr.
        ''' </summary>
        Private istAngemeldetField As Boolean
        
        ''' <summary>
        ''' Has the same Long type as TTallaRioateAdresseRequest.GhostAdresseID, so a value from
        ''' there can be assigned directly. If unset, 0 is sent like any other ID.
        ''' </summary>
        Private zustellGhostAdresseIDField As Long
        
        ''' <summary>
        ''' The element is named FinanzOnlineID here, but the matching Long in
        ''' TTallaRioateAdresseRequest is named FinOnlineID, so the two element names differ.
        ''' </summary>
        Private finanzOnlineIDField As Long
        
        '''<remarks/>
        Public Property PerFirmenNr() As Long
            Get
                Return Me.perFirmenNrField
            End Get
            Set
                Me.perFirmenNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property PersonenID() As String
            Get
                Return Me.personenIDField
            End Get
            Set
                Me.personenIDField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property HatSteuern() As Boolean
            Get
                Return Me.hatSteuernField
            End Get
            Set
                Me.hatSteuernField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property HatAktenEinsicht() As Boolean
            Get
                Return Me.hatAktenEinsichtField
            End Get
            Set
                Me.hatAktenEinsichtField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property HatGeldvollmacht() As Boolean
            Get
                Return Me.hatGeldvollmachtField
            End Get
            Set
                Me.hatGeldvollmachtField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property HatZustellvollmacht() As Boolean
            Get
                Return Me.hatZustellvollmachtField
            End Get
            Set
                Me.hatZustellvollmachtField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IstAngemeldet() As Boolean
            Get
                Return Me.istAngemeldetField
            End Get
            Set
                Me.istAngemeldetField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ZustellGhostAdresseID() As Long
            Get
                Return Me.zustellGhostAdresseIDField
            End Get
            Set
                Me.zustellGhostAdresseIDField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property FinanzOnlineID() As Long
            Get
                Return Me.finanzOnlineIDField
            End Get
            Set
                Me.finanzOnlineIDField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostStartVALNENEX55StapelRequest
        
        ''' <summary>
        ''' Only the file name is sent as text; the Boolean flag that follows travels with it in the
        ''' same request.
        ''' </summary>
        Private filenameField As String
        
        ''' <summary>
        ''' FileIsLocatedAtVALNENEX55Server defaults to False when not assigned.
        ''' </summary>
        Private fileIsLocatedAtBMD55ServerField As Boolean
        
        '''<remarks/>
        Public Property Filename() As String
            Get
                Return Me.filenameField
            End Get
            Set
                Me.filenameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property FileIsLocatedAtVALNENEX55Server() As Boolean
            Get
                ' The element name in the message comes from the public property
                ' FileIsLocatedAtVALNENEX55Server, not from the backing field, because the
                ' serializer reads public properties. Renaming the property changes the message;
                ' renaming the field does not.
                Return Me.fileIsLocatedAtBMD55ServerField
            End Get
            Set
                Me.fileIsLocatedAtBMD55ServerField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostDBXMarkEntriesAsReadRequest
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostDBXGetUnreadEntriesRequest
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostDBXStartImportRequest
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetFirmenbuchNrListeRequest
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetFirmenbuchPersonRequest
        
        ''' <summary>
        ''' FirmenbuchNr is an Integer. Because Option Strict Off allows the implicit conversion,
        ''' assigning a Long above 2,147,483,647 compiles but throws OverflowException at run time.
        ''' </summary>
        Private firmenbuchNrField As Integer
        
        ''' <summary>
        ''' This is a String, so a value with leading zeros keeps them when sent.
        ''' </summary>
        Private plzField As String
        
        ''' <summary>
        ''' Sent as a dateTime rather than a date, so any time part of the assigned value goes too.
        ''' Assign the value's .Date to send midnight.
        ''' </summary>
        Private geburtsdatumField As Date
        
        '''<remarks/>
        Public Property FirmenbuchNr() As Integer
            Get
                Return Me.firmenbuchNrField
            End Get
            Set
                Me.firmenbuchNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Plz() As String
            Get
                Return Me.plzField
            End Get
            Set
                Me.plzField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Geburtsdatum() As Date
            Get
                Return Me.geburtsdatumField
            End Get
            Set
                Me.geburtsdatumField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetFristArtRequest
        
        ''' <summary>
        ''' Has the same Integer type as FristArt_Nr in TBMDGhostCreateFristRequest, so a value can
        ''' be moved between them without conversion.
        ''' </summary>
        Private fristArtNrField As Integer
        
        '''<remarks/>
        Public Property FristArtNr() As Integer
            Get
                Return Me.fristArtNrField
            End Get
            Set
                Me.fristArtNrField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetPersonBySteuerNrRequest
        
        ''' <summary>
        ''' Kept as a String, so separators and leading zeros pass through exactly as assigned, the
        ''' same as FASteuerNr in TBMDGhostNTCSAutoverbuchenRequest.
        ''' </summary>
        Private fASteuerNrField As String
        
        '''<remarks/>
        Public Property FASteuerNr() As String
            Get
                Return Me.fASteuerNrField
            End Get
            Set
                Me.fASteuerNrField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGetBuchungsParamRequest
        
        ''' <summary>
        ''' This is an Integer code with no enumeration in this class, and 0 is sent when
        ''' unassigned.
        ''' </summary>
        Private intervallKzField As Integer
        
        ''' <summary>
        ''' Serialized as a dateTime, including the time part of the assigned value.
        ''' </summary>
        Private stichtagField As Date
        
        '''<remarks/>
        Public Property IntervallKz() As Integer
            Get
                Return Me.intervallKzField
            End Get
            Set
                Me.intervallKzField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Stichtag() As Date
            Get
                Return Me.stichtagField
            End Get
            Set
                Me.stichtagField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetOnlineValuesRequest
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostSetVollmachtIstAngemeldetRequest
        
        ''' <summary>
        ''' The element is named FirmenNr here but PerFirmenNr in TTallaRioateVollmachtRequest, so
        ''' the two messages cannot share one object even though both carry IstAngemeldet.
        ''' </summary>
        Private firmenNrField As Long
        
        Private personenIDField As String
        
        ''' <summary>
        ''' The flag is sent whether it is True or False; this request has no way to leave it out.
        ''' </summary>
        Private istAngemeldetField As Boolean
        
        '''<remarks/>
        Public Property FirmenNr() As Long
            Get
                Return Me.firmenNrField
            End Get
            Set
                Me.firmenNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property PersonenID() As String
            Get
                Return Me.personenIDField
            End Get
            Set
                Me.personenIDField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IstAngemeldet() As Boolean
            Get
                Return Me.istAngemeldetField
            End Get
            Set
                Me.istAngemeldetField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TTallaRioateAdresseRequest
        
        ''' <summary>
        ''' Uses the same Long type as ZustellGhostAdresseID in TTallaRioateVollmachtRequest, so an
        ''' ID held in one can be assigned to the other directly.
        ''' </summary>
        Private ghostAdresseIDField As Long
        
        Private firmenNrField As Long
        
        ''' <summary>
        ''' The whole address is held as one String, with no separate members for its parts.
        ''' </summary>
        Private adressenTextField As String
        
        ''' <summary>
        ''' The element is named FinOnlineID here, whereas TTallaRioateVollmachtRequest names its
        ''' Long FinanzOnlineID.
        ''' </summary>
        Private finOnlineIDField As Long
        
        '''<remarks/>
        Public Property GhostAdresseID() As Long
            Get
                Return Me.ghostAdresseIDField
            End Get
            Set
                Me.ghostAdresseIDField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property FirmenNr() As Long
            Get
                Return Me.firmenNrField
            End Get
            Set
                Me.firmenNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property AdressenText() As String
            Get
                Return Me.adressenTextField
            End Get
            Set
                Me.adressenTextField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property FinOnlineID() As Long
            Get
                Return Me.finOnlineIDField
            End Get
            Set
                Me.finOnlineIDField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostFirmenbuchOnlineValuesRequest
        
        ''' <summary>
        ''' TBMDGhostFirmenbuchOnlineValuesRequest and TBMDGhostFinOnlineValuesRequest each hold
        ''' only this Long. They have the same shape but are separate types, so one cannot be passed
        ''' where the other is expected.
        ''' </summary>
        Private firmenNrField As Long
        
        '''<remarks/>
        Public Property FirmenNr() As Long
            Get
                Return Me.firmenNrField
            End Get
            Set
                Me.firmenNrField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostFinOnlineValuesRequest
        
        ''' <summary>
        ''' This has the same single Long member as TBMDGhostFirmenbuchOnlineValuesRequest, and it
        ''' is sent as 0 when not assigned.
        ''' </summary>
        Private firmenNrField As Long
        
        '''<remarks/>
        Public Property FirmenNr() As Long
            Get
                Return Me.firmenNrField
            End Get
            Set
                Me.firmenNrField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostCreateAufgabeRequest2
        
        ''' <summary>
        ''' Kunde_ and Sachbearb_ each pair a Long number with a String ID, the same shape as
        ''' PerFirmenNr and PersonenID elsewhere. The underscore is part of the element name sent.
        ''' </summary>
        Private kunde_FirmenNrField As Long
        
        Private kunde_IDField As String
        
        Private sachbearb_FirmenNrField As Long
        
        Private sachbearb_IDField As String
        
        ''' <summary>
        ''' Institution_Art, Institution_LandNr and Institution_Nr have three different types:
        ''' String, Integer and Long. All three are always sent, with Nothing for the String and 0
        ''' for the numbers when unset.
        ''' </summary>
        Private institution_ArtField As String
        
        Private institution_LandNrField As Integer
        
        Private institution_NrField As Long
        
        Private betreffField As String
        
        ''' <summary>
        ''' Sent as a full dateTime, unlike FristDatum in TBMDGhostCreateFristRequest, which sends
        ''' only the calendar day.
        ''' </summary>
        Private sollErledigungField As Date
        
        ''' <summary>
        ''' HauptKategorie_Nr and Prioritaet_Nr are bare Integer codes with no enumeration in this
        ''' class, and both are sent as 0 when unset.
        ''' </summary>
        Private hauptKategorie_NrField As Integer
        
        Private prioritaet_NrField As Integer
        
        ''' <summary>
        ''' This is the same TBMDSOAPBinary type as Dokument in TBMDGhostCreateDocumentRequest, so
        ''' one attachment object can be assigned to both requests.
        ''' </summary>
        Private dokumentField As TBMDSOAPBinary
        
        ''' <summary>
        ''' This is an Integer count with no range check in this class, so a value of -1 is sent as
        ''' -1.
        ''' </summary>
        Private erinnerungInTagenField As Integer
        
        ''' <summary>
        ''' The element is named DokumentKategorie here but DokumentKategorieNr in
        ''' TBMDGhostCreateDocumentRequest, though both are Strings.
        ''' </summary>
        Private dokumentKategorieField As String
        
        Private dokumentBetreffField As String
        
        Private archivNrField As Long
        
        ''' <summary>
        ''' Sent as XML text, so characters such as &lt; are escaped as &amp;lt; by the serializer,
        ''' and any markup inside the text arrives intact as characters.
        ''' </summary>
        Private aufgabenTextField As String
        
        Private istSVSField As Boolean
        
        ''' <summary>
        ''' This is a separate flag sent beside AufgabenText; nothing in this class checks it
        ''' against what the text contains.
        ''' </summary>
        Private istHTMLField As Boolean
        
        '''<remarks/>
        Public Property Kunde_FirmenNr() As Long
            Get
                Return Me.kunde_FirmenNrField
            End Get
            Set
                Me.kunde_FirmenNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Kunde_ID() As String
            Get
                Return Me.kunde_IDField
            End Get
            Set
                Me.kunde_IDField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Sachbearb_FirmenNr() As Long
            Get
                Return Me.sachbearb_FirmenNrField
            End Get
            Set
                Me.sachbearb_FirmenNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Sachbearb_ID() As String
            Get
                Return Me.sachbearb_IDField
            End Get
            Set
                Me.sachbearb_IDField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Institution_Art() As String
            Get
                Return Me.institution_ArtField
            End Get
            Set
                Me.institution_ArtField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Institution_LandNr() As Integer
            Get
                Return Me.institution_LandNrField
            End Get
            Set
                Me.institution_LandNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Institution_Nr() As Long
            Get
                Return Me.institution_NrField
            End Get
            Set
                Me.institution_NrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Betreff() As String
            Get
                Return Me.betreffField
            End Get
            Set
                Me.betreffField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property SollErledigung() As Date
            Get
                Return Me.sollErledigungField
            End Get
            Set
                Me.sollErledigungField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property HauptKategorie_Nr() As Integer
            Get
                Return Me.hauptKategorie_NrField
            End Get
            Set
                Me.hauptKategorie_NrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Prioritaet_Nr() As Integer
            Get
                Return Me.prioritaet_NrField
            End Get
            Set
                Me.prioritaet_NrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Dokument() As TBMDSOAPBinary
            Get
                Return Me.dokumentField
            End Get
            Set
                Me.dokumentField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ErinnerungInTagen() As Integer
            Get
                Return Me.erinnerungInTagenField
            End Get
            Set
                Me.erinnerungInTagenField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DokumentKategorie() As String
            Get
                Return Me.dokumentKategorieField
            End Get
            Set
                Me.dokumentKategorieField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DokumentBetreff() As String
            Get
                Return Me.dokumentBetreffField
            End Get
            Set
                Me.dokumentBetreffField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ArchivNr() As Long
            Get
                Return Me.archivNrField
            End Get
            Set
                Me.archivNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property AufgabenText() As String
            Get
                Return Me.aufgabenTextField
            End Get
            Set
                Me.aufgabenTextField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IstSVS() As Boolean
            Get
                Return Me.istSVSField
            End Get
            Set
                Me.istSVSField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IstHTML() As Boolean
            Get
                Return Me.istHTMLField
            End Get
            Set
                Me.istHTMLField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostCreateFristRequest
        
        ''' <summary>
        ''' This request shares its first eight members with TBMDGhostCreateAufgabeRequest2. It
        ''' lacks SollErledigung, HauptKategorie_Nr, DokumentBetreff, AufgabenText and IstHTML, and
        ''' adds FristArt_Nr, FristBeginn, DokBezugsjahr, FristText, FristDatum, IstAbruf and
        ''' Abgabejahr.
        ''' </summary>
        Private kunde_FirmenNrField As Long
        
        Private kunde_IDField As String
        
        Private sachbearb_FirmenNrField As Long
        
        Private sachbearb_IDField As String
        
        Private institution_ArtField As String
        
        Private institution_LandNrField As Integer
        
        Private institution_NrField As Long
        
        Private betreffField As String
        
        ''' <summary>
        ''' This Integer has the same type as FristArtNr in TBMDGhostGetFristArtRequest.
        ''' </summary>
        Private fristArt_NrField As Integer
        
        Private prioritaet_NrField As Integer
        
        ''' <summary>
        ''' Holds the same TBMDSOAPBinary type used by the other two create requests. If it is
        ''' Nothing, no document content is sent.
        ''' </summary>
        Private dokumentField As TBMDSOAPBinary
        
        Private erinnerungInTagenField As Integer
        
        Private dokumentKategorieField As String
        
        ''' <summary>
        ''' Because the property declares the date data type, only the calendar day is sent, and any
        ''' time assigned here is dropped in the message.
        ''' </summary>
        Private fristBeginnField As Date
        
        ''' <summary>
        ''' DokBezugsjahr and Abgabejahr are two separate Integer years; setting one does not fill
        ''' the other, and an unset one is sent as 0.
        ''' </summary>
        Private dokBezugsjahrField As Integer
        
        Private fristTextField As String
        
        Private archivNrField As Long
        
        ''' <summary>
        ''' Like FristBeginn, this is date-only in the message. An unset value is still sent, as the
        ''' calendar day of Date.MinValue, rather than being omitted.
        ''' </summary>
        Private fristDatumField As Date
        
        ''' <summary>
        ''' This Boolean is always written and is False unless set.
        ''' </summary>
        Private istAbrufField As Boolean
        
        Private abgabejahrField As Integer
        
        Private istSVSField As Boolean
        
        '''<remarks/>
        Public Property Kunde_FirmenNr() As Long
            Get
                Return Me.kunde_FirmenNrField
            End Get
            Set
                Me.kunde_FirmenNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Kunde_ID() As String
            Get
                Return Me.kunde_IDField
            End Get
            Set
                Me.kunde_IDField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Sachbearb_FirmenNr() As Long
            Get
                Return Me.sachbearb_FirmenNrField
            End Get
            Set
                Me.sachbearb_FirmenNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Sachbearb_ID() As String
            Get
                Return Me.sachbearb_IDField
            End Get
            Set
                Me.sachbearb_IDField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Institution_Art() As String
            Get
                Return Me.institution_ArtField
            End Get
            Set
                Me.institution_ArtField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Institution_LandNr() As Integer
            Get
                Return Me.institution_LandNrField
            End Get
            Set
                Me.institution_LandNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Institution_Nr() As Long
            Get
                Return Me.institution_NrField
            End Get
            Set
                Me.institution_NrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Betreff() As String
            Get
                Return Me.betreffField
            End Get
            Set
                Me.betreffField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property FristArt_Nr() As Integer
            Get
                Return Me.fristArt_NrField
            End Get
            Set
                Me.fristArt_NrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Prioritaet_Nr() As Integer
            Get
                Return Me.prioritaet_NrField
            End Get
            Set
                Me.prioritaet_NrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Dokument() As TBMDSOAPBinary
            Get
                Return Me.dokumentField
            End Get
            Set
                Me.dokumentField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ErinnerungInTagen() As Integer
            Get
                Return Me.erinnerungInTagenField
            End Get
            Set
                Me.erinnerungInTagenField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DokumentKategorie() As String
            Get
                Return Me.dokumentKategorieField
            End Get
            Set
                Me.dokumentKategorieField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.SoapElementAttribute(DataType:="date")>  _
        Public Property FristBeginn() As Date
            Get
                ' The getter still returns the full Date with its time, because only serialization
                ' drops the time. A value read from a received message comes back at midnight.
                Return Me.fristBeginnField
            End Get
            Set
                Me.fristBeginnField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DokBezugsjahr() As Integer
            Get
                Return Me.dokBezugsjahrField
            End Get
            Set
                Me.dokBezugsjahrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property FristText() As String
            Get
                Return Me.fristTextField
            End Get
            Set
                Me.fristTextField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ArchivNr() As Long
            Get
                Return Me.archivNrField
            End Get
            Set
                Me.archivNrField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.SoapElementAttribute(DataType:="date")>  _
        Public Property FristDatum() As Date
            Get
                ' As with FristBeginn, a time assigned through the setter survives in this object
                ' but not in the serialized message.
                Return Me.fristDatumField
            End Get
            Set
                Me.fristDatumField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IstAbruf() As Boolean
            Get
                Return Me.istAbrufField
            End Get
            Set
                Me.istAbrufField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Abgabejahr() As Integer
            Get
                Return Me.abgabejahrField
            End Get
            Set
                Me.abgabejahrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IstSVS() As Boolean
            Get
                Return Me.istSVSField
            End Get
            Set
                Me.istSVSField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetZustaendigkeitRequest
        
        ''' <summary>
        ''' FirmenNr and PersonenID come with the Integer BereichNr and the Boolean IstVollmacht.
        ''' All four are sent, and IstVollmacht goes out as False when not set.
        ''' </summary>
        Private firmenNrField As Long
        
        Private personenIDField As String
        
        Private bereichNrField As Integer
        
        Private istVollmachtField As Boolean
        
        '''<remarks/>
        Public Property FirmenNr() As Long
            Get
                Return Me.firmenNrField
            End Get
            Set
                Me.firmenNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property PersonenID() As String
            Get
                Return Me.personenIDField
            End Get
            Set
                Me.personenIDField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property BereichNr() As Integer
            Get
                Return Me.bereichNrField
            End Get
            Set
                Me.bereichNrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IstVollmacht() As Boolean
            Get
                Return Me.istVollmachtField
            End Get
            Set
                Me.istVollmachtField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetLicencesRequest
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDIsGhostLicencedRequest
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(TBMDTaskResultRequest)),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDTaskStatusRequest
        
        ''' <summary>
        ''' UInteger ranges from 0 to 4,294,967,295. Under the default overflow checks, an Integer
        ''' -1 assigned here throws OverflowException instead of wrapping. Because of the
        ''' SoapInclude on this class, a TBMDTaskResultRequest placed where this base type is
        ''' declared is serialized with its own type name.
        ''' </summary>
        Private taskIdField As UInteger
        
        '''<remarks/>
        Public Property TaskId() As UInteger
            Get
                Return Me.taskIdField
            End Get
            Set
                ' TBMDTaskResultRequest inherits this property unchanged, so the same TaskId value
                ' works for both the status request and the result request.
                Me.taskIdField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDTaskResultRequest
        Inherits TBMDTaskStatusRequest
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDGetPackageInfoRequest
        
        ''' <summary>
        ''' This is an Integer, sent as 0 when unassigned. A Long above 2,147,483,647 assigned here
        ''' compiles under Option Strict Off but throws OverflowException at run time.
        ''' </summary>
        Private bMDPackageNumberField As Integer
        
        '''<remarks/>
        Public Property BMDPackageNumber() As Integer
            Get
                Return Me.bMDPackageNumberField
            End Get
            Set
                Me.bMDPackageNumberField = value
            End Set
        End Property
    End Class
End Namespace

Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace BMDNTCSSOAP

    ' Answer and data types of IBMDSOAPGhostservice not in Reference.vb, SOAP-encoded like those: only
    ' the members the code reads. Element names are the field names.

    <System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Public Enum TBMDSOAPTaskStatus ' states before stsFinished mean still running (FinOn.AutoverbuchenExe.vb)
        ''' <summary>
        ''' The implicit values follow declaration order, from stsRunning = 0 to stsTerminated = 3.
        ''' The serializer writes and reads each member by its name. A name the service sends that
        ''' is not listed here makes deserialization fail, and reordering the members changes every
        ''' comparison made on their numeric values.
        ''' </summary>
        stsRunning
        stsFinished
        stsError
        ''' <summary>
        ''' stsError and stsTerminated both come after stsFinished. An order check against
        ''' stsFinished therefore treats them as no longer running, the same as success, and only
        ''' the exact value tells the three apart.
        ''' </summary>
        stsTerminated
    End Enum

    ''' <summary>
    ''' Status of every answer: Code 0 = ok (2110-2113 see SOAP_NTCS), Description the text.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDSOAPStatus
        ''' <summary>
        ''' This is an Integer, so a Status element with no Code child deserializes to 0. That
        ''' cannot be told apart from a real ok.
        ''' </summary>
        Public Code As Integer
        ''' <summary>
        ''' This is Nothing when the element is absent, so it needs a Nothing check before it is
        ''' concatenated or compared. Success is decided by Code alone.
        ''' </summary>
        Public Description As String
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDPlainText
        ''' <summary>
        ''' Username and Password are sent as plain string elements. The serializer adds only XML
        ''' escaping to them, nothing else.
        ''' </summary>
        Public Username As String
        Public Password As String
        ''' <summary>
        ''' The element here is named DBAlias, while the base-info answer calls its field
        ''' DatabaseAlias. Renaming either field renames its element and breaks the match with the
        ''' service.
        ''' </summary>
        Public DBAlias As String
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDLoginRequest
        ''' <summary>
        ''' Auth is the only member. A new request has it as Nothing, so the credentials must be
        ''' assigned before sending.
        ''' </summary>
        Public Auth As TBMDPlainText
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDLoginResponse
        ''' <summary>
        ''' Check Status.Code before using Session.
        ''' </summary>
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' This is held as an opaque string and is Nothing when the element is missing. None of the
        ''' request types declared here has a field for it.
        ''' </summary>
        Public Session As String
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDLogoutRequest
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDLogoutResponse
        ''' <summary>
        ''' This answer carries only Status, so its Code is the sole sign of how the logout went.
        ''' </summary>
        Public Status As TBMDSOAPStatus
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDNTCSSOAPServiceBaseInfoRequest
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDNTCSSOAPServiceBaseInfoResponse
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' This can be compared with the DBAlias sent in TBMDPlainText.
        ''' </summary>
        Public DatabaseAlias As String
        ''' <summary>
        ''' This is kept as a string, so ordering versions by string comparison can misrank them.
        ''' For example, "10" sorts before "9".
        ''' </summary>
        Public NTCSVersion As String
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDGetCustomerInfoRequest
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDGetCustomerInfoResponse
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' CustomerNumber and DBLicenceCount are Integers, so a missing element yields 0 rather
        ''' than Nothing. A count of 0 then cannot be told from an absent one.
        ''' </summary>
        Public CustomerNumber As Integer
        Public DBLicenceCount As Integer
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDGetPackageInfoResponse
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' A Boolean defaults to False when the element is absent, so a missing IsPackageLicenced
        ''' reads as not licensed. LicenceCount likewise falls to 0, and PackageName to Nothing.
        ''' </summary>
        Public IsPackageLicenced As Boolean
        Public LicenceCount As Integer
        Public PackageName As String
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/soap")>  _
    Partial Public Class TBMDTaskStatusResponse
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' If the answer has no TaskStatus element, the field keeps its default, stsRunning (value
        ''' 0). A caller polling until a later state would then keep waiting.
        ''' </summary>
        Public TaskStatus As TBMDSOAPTaskStatus
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetLicencesResponse
        ''' <summary>
        ''' This is the first type under the second namespace attribute. The encoded type name is
        ''' qualified with that namespace, so moving a type to the other attribute breaks matching
        ''' with the service's answers.
        ''' </summary>
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' This is Nothing when the answer holds no array, while an empty array has length 0. Check
        ''' for Nothing before iterating.
        ''' </summary>
        Public Licences As String()
    End Class

    ''' <summary>
    ''' The credentials come encrypted (bmdecrypt).
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostFirmenbuchOnlineValuesResponse
        Public Status As TBMDSOAPStatus
        Public BenutzerWS As String
        ''' <summary>
        ''' All four strings are held exactly as received and are Nothing when absent, so each needs
        ''' decrypting and a Nothing check before use.
        ''' </summary>
        Public PasswortWS As String
        Public Passwort As String
        Public WTCode As String
    End Class

    ''' <summary>
    ''' The credentials come encrypted (bmdecrypt).
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostFinOnlineValuesResponse
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' There are six strings, each Nothing when absent. The same names recur with a FinOnline
        ''' prefix in TBMDGhostOnlineValuesObj, which adds FirmenNr but has no TwoFactorSecret.
        ''' </summary>
        Public Teilnehmer As String
        Public Benutzer As String
        Public Pin As String
        Public BenutzerWS As String
        Public PinWS As String
        Public TwoFactorSecret As String
    End Class

    ''' <summary>
    ''' FirmenNr is Nothing when no firm is linked to the register number.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDFirmenbuchObj
        Public FirmenbuchNr As String
        ''' <summary>
        ''' This is a String, unlike the Long FirmenNr in TBMDPersonObj, which is why Nothing can
        ''' mark the unlinked case. Converting it to a number needs a Nothing check first.
        ''' </summary>
        Public FirmenNr As String
        Public PersonenID As String
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetFirmenbuchNrListeResponse
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' This holds register numbers only. TBMDGhostGetFirmenbuchNrListeResponse2 instead returns
        ''' objects pairing FirmenbuchNr with FirmenNr and PersonenID.
        ''' </summary>
        Public FirmenbuchNrList As String()
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetFirmenbuchNrListeResponse2
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' Both levels need checks: the array is Nothing when absent, and an element's FirmenNr may
        ''' also be Nothing.
        ''' </summary>
        Public FirmenbuchObjList As TBMDFirmenbuchObj()
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDPersonObj
        ''' <summary>
        ''' This is a Long, so an absent FirmenNr deserializes to 0 instead of Nothing. In
        ''' TBMDFirmenbuchObj the same name is a String.
        ''' </summary>
        Public FirmenNr As Long
        Public PersonenID As String
        Public FirmenbuchNr As String
        Public Name As String
        Public Vorname As String
        Public Zusatzname As String
        Public PLZ As String
        ''' <summary>
        ''' A Date falls to Date.MinValue when the element is missing. SOAP encoding carries it as a
        ''' date with a time, so compare only the Date part when matching values.
        ''' </summary>
        Public Geburtsdatum As Date
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetFirmenbuchPersonResponse
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' This is Nothing when absent, so take its Length only after a Nothing check.
        ''' </summary>
        Public PersonenList As TBMDPersonObj()
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetPersonBySteuerNrResponse
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' FirmenNr and STBFirmenNr are Longs that fall to 0 when missing, while PersonenID and
        ''' PersonenNr are Strings that fall to Nothing. A not-found answer may therefore show 0 and
        ''' Nothing rather than an error, which leaves Status.Code as the check.
        ''' </summary>
        Public FirmenNr As Long
        Public PersonenID As String
        Public PersonenNr As String
        Public STBFirmenNr As Long
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetZustaendigkeitResponse
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' When absent, MitFirmenNr falls to 0 and MitPersonenID to Nothing.
        ''' </summary>
        Public MitFirmenNr As Long
        Public MitPersonenID As String
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostCreateAufgabeResponse
        ''' <summary>
        ''' This answer declares only Status, so success or failure shows only in Status.Code.
        ''' </summary>
        Public Status As TBMDSOAPStatus
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostCreateDocumentResponse
        ''' <summary>
        ''' Like the other create answers, this holds only Status.
        ''' </summary>
        Public Status As TBMDSOAPStatus
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostCreateFristResponse
        ''' <summary>
        ''' Only Status is declared, so nothing identifies the created entry.
        ''' </summary>
        Public Status As TBMDSOAPStatus
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetFristArtResponse
        ''' <summary>
        ''' Only Status is declared. Any further elements the service sends are skipped by the
        ''' serializer, since no field matches them.
        ''' </summary>
        Public Status As TBMDSOAPStatus
    End Class

    ''' <summary>
    ''' One databox protocol entry; XMLString holds <XML> with SATZNR/FEHLTEXT pairs.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostFinOnDBXEntry
        ''' <summary>
        ''' The numeric fields are Integer or Long and default to 0 when absent. Steuernummer and
        ''' XMLString default to Nothing.
        ''' </summary>
        Public FirmenNr As Long
        Public PaketLfdNr As Integer
        Public SatzNr As Integer
        ''' <summary>
        ''' This is an Integer, so leading zeros in the sent text are dropped; "0123" reads as 123.
        ''' </summary>
        Public Finanzamt As Integer
        ''' <summary>
        ''' This is a String, so its formatting, leading zeros included, is kept exactly as sent.
        ''' </summary>
        Public Steuernummer As String
        Public ErklNr As Integer
        Public ErklJahr As Integer
        Public Einreichstatus As Integer
        Public PaketProtokollart As Integer
        ''' <summary>
        ''' The embedded markup arrives escaped and comes back as plain text, so it must be parsed
        ''' separately, for example with XDocument.Parse. A Nothing value must be caught first,
        ''' because parsing Nothing throws.
        ''' </summary>
        Public XMLString As String
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostDBXGetUnreadEntriesResponse
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' A Nothing array here means the answer had no entries element.
        ''' </summary>
        Public DBXEntryList As TBMDGhostFinOnDBXEntry()
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostDBXMarkEntriesAsReadResponse
        ''' <summary>
        ''' This answer carries only Status, so it gives no list of which entries were marked.
        ''' </summary>
        Public Status As TBMDSOAPStatus
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostStartVALNENEX55StapelResponse
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' This is a UInteger (range 0 to 4294967295). A value such as 3000000000 fits here, but
        ''' converting it with CInt throws an OverflowException.
        ''' </summary>
        Public TaskId As UInteger
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostNTCSAutoverbuchenResponse
        ''' <summary>
        ''' Unlike the start answer above, this one has no TaskId, so Status.Code is its whole
        ''' result.
        ''' </summary>
        Public Status As TBMDSOAPStatus
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostSetZahlungenResponse
        ''' <summary>
        ''' Only Status comes back, so the caller learns success or failure but gets no result per
        ''' item.
        ''' </summary>
        Public Status As TBMDSOAPStatus
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostZahlungsplanObj
        Public FASteuerNr As String
        ''' <summary>
        ''' This is Date.MinValue when absent, which is earlier than any other date. Check for it
        ''' before comparing.
        ''' </summary>
        Public LetzterBescheid As Date
        ''' <summary>
        ''' This is a single String, not an array. If it holds several addresses, splitting them is
        ''' left to the reader.
        ''' </summary>
        Public EmailAdressen As String
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetZahlungsplanChangesResponse
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' This is Nothing when the element is missing, and each element has its own date that may
        ''' be Date.MinValue.
        ''' </summary>
        Public ZahlungsplanObjects As TBMDGhostZahlungsplanObj()
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostFinOnMeldungObj
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetFinOnlineMeldungenResponse
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' TBMDGhostFinOnMeldungObj declares no fields, so each element deserializes as an empty
        ''' object. Only the array's length carries information.
        ''' </summary>
        Public FinOnMeldungObjects As TBMDGhostFinOnMeldungObj()
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDBuchungsParamObj
        Public FirmenNr As Long
        Public FASteuerNr As String
        ''' <summary>
        ''' This is an Integer and falls to 0 when absent.
        ''' </summary>
        Public BuchungsKz As Integer
        ''' <summary>
        ''' The two directory fields are separate strings, each Nothing when absent. Nothing here
        ''' decides which one applies.
        ''' </summary>
        Public FibuVerzeichnis5x As String
        Public FibuVerzeichnisNTCS As String
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGetBuchungsParamResponse
        Public Status As TBMDSOAPStatus
        ''' <summary>
        ''' This is Nothing when absent. Each element carries its own FirmenNr.
        ''' </summary>
        Public BuchungsParams As TBMDBuchungsParamObj()
    End Class

    ''' <summary>
    ''' FinOnline logins of one firm, encrypted (bmdecrypt).
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostOnlineValuesObj
        ''' <summary>
        ''' This ties each set of logins to one firm. Since OnlineValues is an array, one answer can
        ''' hold several firms, and nothing here stops a number from repeating.
        ''' </summary>
        Public FirmenNr As Long
        Public FinOnlineTeilnehmer As String
        Public FinOnlineBenutzer As String
        Public FinOnlinePin As String
        Public FinOnlineBenutzerWS As String
        Public FinOnlinePinWS As String
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostGetOnlineValuesResponse
        Public Status As TBMDSOAPStatus
        Public OnlineValues As TBMDGhostOnlineValuesObj()
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TTallaRioateAdresseResponse
        ''' <summary>
        ''' Only Status is declared, so this answer reports nothing beyond success or failure.
        ''' </summary>
        Public Status As TBMDSOAPStatus
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TTallaRioateVollmachtResponse
        ''' <summary>
        ''' As with the address answer, Status.Code is the only result.
        ''' </summary>
        Public Status As TBMDSOAPStatus
    End Class

    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://www.bmd.at/ghost")>  _
    Partial Public Class TBMDGhostSetVollmachtIstAngemeldetResponse
        ''' <summary>
        ''' This answer also carries only Status.
        ''' </summary>
        Public Status As TBMDSOAPStatus
    End Class

End Namespace

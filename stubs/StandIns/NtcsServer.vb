' Stand-in for the accounting server's SOAP interface IBMDSOAPGhost ("NTCS") at http://127.0.0.1:1222/soap/IBMDSOAPGhost
' (setting sys_NTCS_SOAP_Service): RPC/encoded SOAP 1.1 as ZenvaTor's proxy BMDNTCSSOAP sends it. It answers the operations
' the code calls from data/ntcs.xml. Login hands out sessions; any other call without a valid one gets the fault
' "1009: Keine Session". Credentials go out crypt99-encrypted (hex) with the login's password, as ZenvaTor's bmdecrypt reads
' them. What the code creates or sends (tasks, documents, deadlines, batches, bookings, payments, address and power
' of attorney updates) is stored as OutDir/ntcs/<operation>_<n>.xml, a document's binary beside it. Licences: refused.
Imports System.IO
Imports System.Net
Imports System.Xml.Linq

Public Class NtcsServer
    Inherits HttpStandIn
    Private Shared ReadOnly SOAP As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Shared ReadOnly ENC As XNamespace = "http://schemas.xmlsoap.org/soap/encoding/"
    Private Shared ReadOnly XSD As XNamespace = "http://www.w3.org/2001/XMLSchema"
    Private Shared ReadOnly GHOST As XNamespace = "http://www.bmd.at/ghost"
    Private ReadOnly sessions As New Dictionary(Of String, String) ' session -> password of its login
    Private ReadOnly batches As New Dictionary(Of String, String) ' task id -> TBMDSOAPTaskStatus
    Private ReadOnly dbxGiven As New HashSet(Of String), dbxRead As New HashSet(Of String)
    Private n As Integer

    Public Sub New(Optional port As Integer = 1222)
        MyBase.New("http://127.0.0.1:" & port & "/", "http://localhost:" & port & "/")
    End Sub

    Protected Overrides Sub answer(ctx As HttpListenerContext)
        Dim env As XElement = XDocument.Load(ctx.Request.InputStream).Root
        Dim body As XElement = env.Element(SOAP + "Body"), call1 As XElement = body.Elements().First()
        Dim op As String = call1.Name.LocalName
        Dim sid As String = CStr(env.Element(SOAP + "Header")?.Descendants("Value").FirstOrDefault())
        Dim ret As XElement
        If op <> "Login" AndAlso (sid Is Nothing OrElse Not sessions.ContainsKey(sid)) Then
            ctx.Response.StatusCode = 500
            ret = New XElement(SOAP + "Fault", New XElement("faultcode", "soap:Client"), New XElement("faultstring", "1009: Keine Session"))
        Else
            ret = New XElement(XName.Get(op & "Response", "urn:IBMDSOAPGhost"), New XElement("return", operate(op, inline(call1.Element("Request"), body), sid)))
        End If
        Dim doc As New XElement(SOAP + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", SOAP), New XAttribute(XNamespace.Xmlns + "xsd", XSD),
            New XAttribute(XNamespace.Xmlns + "g", GHOST), New XAttribute(XNamespace.Xmlns + "enc", ENC), New XElement(SOAP + "Body", ret))
        Dim b As Byte() = Text.Encoding.UTF8.GetBytes(doc.ToString(SaveOptions.DisableFormatting))
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.OutputStream.Write(b, 0, b.Length)
    End Sub

    ' The request with its multi-ref parts (href="#id") put in place and names without namespaces.
    Private Function inline(e As XElement, body As XElement) As XElement
        Dim src As XElement = If(e.@href Is Nothing, e, body.Elements().First(Function(x) "#" & x.@id = e.@href))
        Return New XElement(e.Name.LocalName, If(src.HasElements, src.Elements().Select(Function(c) inline(c, body)), CObj(src.Value)))
    End Function

    ''' <summary>The answer's fields: Status (Code 0 = ok, 2110 no filter, 2111 no hits, 2112 tax number unknown,
    ''' 2113 tax number ambiguous, 1001 login refused) and the operation's data.</summary>
    Private Function operate(op As String, req As XElement, sid As String) As List(Of XElement)
        Dim d As XElement = XDocument.Load(Path.Combine(DataDir, "ntcs.xml")).Root
        Dim v As Func(Of String, String) = Function(f) CStr(req.Element(f))
        Dim key As String = If(sid IsNot Nothing AndAlso sessions.ContainsKey(sid), sessions(sid), Nothing)
        Dim code As Integer = 0, text As String = "", out As New List(Of XElement)
        Dim firm As XElement = d.Elements("firm").FirstOrDefault(Function(f) f.@FirmenNr = v("FirmenNr"))
        Dim persons As IEnumerable(Of XElement) = d.Elements("person")
        Select Case op
            Case "Login"
                Dim u As XElement = d.Elements("user").FirstOrDefault(Function(x) x.@name = CStr(req.Element("Auth").Element("Username")) AndAlso x.@password = CStr(req.Element("Auth").Element("Password")))
                If u Is Nothing Then
                    code = 1001 : text = "Anmeldung fehlgeschlagen"
                Else
                    Dim s As String = Guid.NewGuid().ToString("N")
                    sessions(s) = u.@password
                    out.Add(New XElement("Session", s))
                End If
            Case "Logout"
                sessions.Remove(sid)
            Case "BMDNTCSSOAPServiceBaseInfo"
                out.AddRange(obj("x", d, "DatabaseAlias,NTCSVersion").Elements())
            Case "GetCustomerInfo"
                out.AddRange(obj("x", d, "CustomerNumber,DBLicenceCount").Elements())
            Case "GetPackageInfo"
                out.AddRange({New XElement("IsPackageLicenced", False), New XElement("LicenceCount", 0)})
            Case "GetLicences"
                out.Add(list("Licences", "xsd:string", {}))
            Case "GetTaskStatus"
                If batches.ContainsKey(v("TaskId")) Then out.Add(New XElement("TaskStatus", batches(v("TaskId")))) Else code = 2111 : text = "Task nicht gefunden"
            Case "GhostGetOnlineValues"
                out.Add(list("OnlineValues", "g:TBMDGhostOnlineValuesObj", d.Elements("firm").Select(Function(f) obj("Item", f, "FirmenNr,FinOnlineTeilnehmer,FinOnlineBenutzer,FinOnlinePin,FinOnlineBenutzerWS,FinOnlinePinWS", key))))
            Case "GhostFinOnlineValues"
                If firm Is Nothing Then code = 2111 : text = "Firma nicht gefunden" Else out.AddRange(obj("x", firm, "FinOnlineTeilnehmer,FinOnlineBenutzer,FinOnlinePin,FinOnlineBenutzerWS,FinOnlinePinWS,TwoFactorSecret", key).Elements().Select(Function(e) New XElement(e.Name.LocalName.Replace("FinOnline", ""), e.Value)))
            Case "GhostFirmenbuchOnlineValues"
                If firm?.Element("firmenbuch") Is Nothing Then code = 2111 : text = "Keine Firmenbuch-Zugangsdaten" Else out.AddRange(obj("x", firm.Element("firmenbuch"), "BenutzerWS,PasswortWS,Passwort,WTCode", key).Elements())
            Case "GhostGetFirmenbuchNrListe"
                out.Add(list("FirmenbuchNrList", "xsd:string", From p In persons Where p.@FirmenbuchNr <> "" Select New XElement("Item", p.@FirmenbuchNr)))
            Case "GhostGetFirmenbuchNrListe2"
                out.Add(list("FirmenbuchObjList", "g:TBMDFirmenbuchObj", From p In persons Where p.@FirmenbuchNr <> "" Select obj("Item", p, "FirmenbuchNr,FirmenNr,PersonenID")))
            Case "GhostGetFirmenbuchPerson"
                Dim fn As String = v("FirmenbuchNr"), plz As String = v("Plz"), geb As Date = toDate(v("Geburtsdatum"))
                Dim hits = From p In persons Where (fn = "0" OrElse Val(digits(p.@FirmenbuchNr)) = Val(fn)) AndAlso (plz = "" OrElse p.@PLZ = plz) AndAlso
                           (geb.Year < 1900 OrElse p.@Geburtsdatum Is Nothing OrElse toDate(p.@Geburtsdatum).Date = geb.Date)
                If fn = "0" AndAlso plz = "" AndAlso geb.Year < 1900 Then
                    code = 2110 : text = "Filter fehlt"
                ElseIf Not hits.Any() Then
                    code = 2111 : text = "Keine Treffer gefunden"
                Else
                    out.Add(list("PersonenList", "g:TBMDPersonObj", hits.Select(Function(p) obj("Item", p, "FirmenNr,PersonenID,FirmenbuchNr,Name,Vorname,Zusatzname,PLZ,Geburtsdatum"))))
                End If
            Case "GhostGetPersonBySteuerNr", "GhostNTCSAutoverbuchen"
                Dim stnr As String = digits(v("FASteuerNr"))
                Dim hits = persons.Where(Function(p) digits(p.@FASteuerNr) = stnr).ToList()
                If stnr = "" Then
                    code = 2110 : text = "Filter fehlt"
                ElseIf hits.Count <> 1 Then
                    code = If(hits.Count = 0, 2112, 2113)
                    text = "Steuernummer " & If(stnr.Length = 9, stnr.Substring(0, 2) & " " & stnr.Substring(2, 3) & "/" & stnr.Substring(5), stnr) & If(code = 2112, " nicht gefunden", " mehrfach vorhanden")
                ElseIf op = "GhostNTCSAutoverbuchen" Then
                    store(op, req)
                Else
                    out.AddRange(obj("x", hits(0), "FirmenNr,PersonenID,PersonenNr,STBFirmenNr").Elements())
                End If
            Case "GhostGetZustaendigkeit"
                Dim z As XElement = person(d, v("FirmenNr"), v("PersonenID"))?.Elements("zust").FirstOrDefault(Function(x) x.@BereichNr = v("BereichNr"))
                If z Is Nothing Then code = 2111 : text = "Keine Zuständigkeit gefunden" Else out.AddRange(obj("x", z, "MitFirmenNr,MitPersonenID").Elements())
            Case "GhostGetFristArt"
                If Not d.Elements("fristart").Any(Function(x) x.@FristArtNr = v("FristArtNr")) Then code = 2111 : text = "Fristart nicht gefunden"
            Case "GhostGetBuchungsparameter"
                out.Add(list("BuchungsParams", "g:TBMDBuchungsParamObj", From b In d.Elements("buchung") Where b.@IntervallKz = v("IntervallKz")
                                                                           Select obj("Item", b, "FirmenNr,FASteuerNr,BuchungsKz,FibuVerzeichnis5x,FibuVerzeichnisNTCS")))
            Case "GhostGetZahlungsplanChanges"
                out.Add(list("ZahlungsplanObjects", "g:TBMDGhostZahlungsplanObj", From z In d.Elements("zahlungsplan") Where toDate(z.@LetzterBescheid) >= toDate(v("BescheidDatum"))
                                                                                   Select obj("Item", z, "FASteuerNr,LetzterBescheid,EmailAdressen")))
            Case "GhostDBXGetUnreadEntries2"
                Dim unread = d.Elements("dbx").Where(Function(x) Not dbxRead.Contains(x.@PaketLfdNr & "/" & x.@SatzNr)).ToList()
                dbxGiven.UnionWith(unread.Select(Function(x) x.@PaketLfdNr & "/" & x.@SatzNr))
                out.Add(list("DBXEntryList", "g:TBMDGhostFinOnDBXEntry", unread.Select(Function(x) obj("Item", x, "FirmenNr,PaketLfdNr,SatzNr,Finanzamt,Steuernummer,ErklNr,ErklJahr,Einreichstatus,PaketProtokollart,XMLString"))))
            Case "GhostDBXMarkEntriesAsRead"
                dbxRead.UnionWith(dbxGiven)
            Case "GhostCreateAufgabe2", "GhostCreateFrist", "GhostCreateDocument"
                If op = "GhostCreateDocument" AndAlso person(d, v("PerFirmenNr"), v("PersonenID")) Is Nothing OrElse
                   op <> "GhostCreateDocument" AndAlso person(d, v("Kunde_FirmenNr"), v("Kunde_ID")) Is Nothing Then
                    code = 2111 : text = "Kunde nicht gefunden"
                Else
                    store(op, req)
                End If
            Case "GhostStartVALNENEX55Stapel"
                Dim f As String = store(op, req), fn As String = v("Filename")
                Dim found As Boolean = File.Exists(fn)
                If found Then File.Copy(fn, f & "_" & fn.Split("\"c, "/"c).Last())
                ' The batch gets its final status here, before the response is sent, so
                ' GetTaskStatus never reports it as still running; the real server runs such a
                ' batch as a background task whose status changes while it runs.
                batches(CStr(n)) = If(found, "stsFinished", "stsError")
                out.Add(New XElement("TaskId", n))
            Case "GhostSetZahlungen", "GhostUpdateAdresse", "GhostUpdateVollmacht", "GhostSetVollmachtIstAngemeldet"
                store(op, req)
            Case Else
                Throw New NotSupportedException(op)
        End Select
        out.Insert(0, New XElement("Status", New XElement("Code", code), New XElement("Description", text)))
        Return out
    End Function

    Private Shared Function person(d As XElement, firm As String, id As String) As XElement
        Return d.Elements("person").FirstOrDefault(Function(p) p.@FirmenNr = firm AndAlso p.@PersonenID = id)
    End Function

    ' The fields named, from src's attributes or child elements of those names; given a key, all but FirmenNr go out encrypted.
    Private Shared Function obj(tag As String, src As XElement, fields As String, Optional key As String = Nothing) As XElement
        Return New XElement(tag, From f In fields.Split(","c) Let s = If(CStr(src.Attribute(f)), CStr(src.Element(f))) Where s IsNot Nothing
                                 Select New XElement(f, If(key Is Nothing OrElse f = "FirmenNr", s, crypt99(s, key))))
    End Function

    Private Shared Function list(name As String, type As String, items As IEnumerable(Of XElement)) As XElement
        Dim a As XElement() = items.ToArray()
        Return New XElement(name, New XAttribute(ENC + "arrayType", type & "[" & a.Length & "]"), a)
    End Function

    Private Shared Function toDate(s As String) As Date
        Return If(String.IsNullOrEmpty(s), Date.MinValue, Xml.XmlConvert.ToDateTime(s, Xml.XmlDateTimeSerializationMode.Unspecified))
    End Function

    Private Shared Function digits(s As String) As String
        Return New String(If(s, "").Where(AddressOf Char.IsDigit).ToArray())
    End Function

    ' Stores the request as OutDir/ntcs/<op>_<n>.xml, a document's bytes as <op>_<n>_<its file name>; returns the path without .xml.
    Private Function store(op As String, req As XElement) As String
        Dim dir As String = Path.Combine(OutDir, "ntcs")
        Directory.CreateDirectory(dir)
        Dim f As String = Path.Combine(dir, op & "_" & Now.ToString("yyyyMMddHHmmss") & "_" & Threading.Interlocked.Increment(n))
        For Each b As XElement In req.Descendants("BinaryData").ToList()
            Dim doc As String = f & "_" & CStr(b.Parent.Element("BinaryName")).Split("\"c, "/"c).Last()
            File.WriteAllBytes(doc, Convert.FromBase64String(b.Value))
            b.Value = Path.GetFileName(doc)
        Next
        Call New XElement(op, req.Elements()).Save(f & ".xml")
        Return f
    End Function

    ' The hex form ZenvaTor's bmdecrypt reads, made with the product's own GHCrypt99.
    Private Shared Function crypt99(s As String, key As String) As String
        Dim r As Object = Nothing
        Call New ZenvaTor.GHCrypt99().crypt99(s, key, r, True)
        Return r
    End Function
End Class

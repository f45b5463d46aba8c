Imports System.IO
Imports Xunit

' The accounting-server wrappers of SOAP_NTCS against the NtcsServer stand-in (data/ntcs.xml), started per test on a free port.
Public Class NtcsTests
    Implements IDisposable
    ''' <summary>
    ''' A fresh folder per test instance keeps the database and the received files apart between
    ''' tests; Dispose deletes it.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "ntcs" & Guid.NewGuid.ToString("N"))
    Private ReadOnly srv As StandIns.NtcsServer

    Public Sub New()
        Directory.CreateDirectory(dir)
        ' NtcsServer writes the calls it receives into this folder.
        StandIns.Main.OutDir = dir
        MakeDb(dir)
        system_crypt_key = "TestKey4711"
        ' The Jet OLE DB connection points at the database file that MakeDb has just created in
        ' the same folder.
        dbGHOST = New sqlApp With {.connectionString = "Data Source=" & dir & "\bmdghost.gdb;Provider=Microsoft.Jet.OLEDB.4.0"}
        dbGHOST.saveSetting("sys_Anlage_Aufgabe", "ja")
        dbGHOST.getMainSettings() ' False here for want of mail settings, all read
        sys_NTCS_Benutzer = "ghost"
        sys_NTCS_Kennwort = "Ghost-2024"
        ' A new licence object, so values from an earlier test cannot reach the ConnectNTCS
        ' assertions.
        GhostLic = New GhostLicenceInfo
        Dim port = FreePort()
        srv = New StandIns.NtcsServer(port)
        srv.Start()
        ' The SOAP client's URL is pointed straight at the free port, not taken from the
        ' sys_NTCS_SOAP_Service setting.
        NTCS = New BMDNTCSSOAP.IBMDSOAPGhostservice With {.Url = "http://127.0.0.1:" & port & "/soap/IBMDSOAPGhost"}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped before the folder it writes into is deleted.
        srv.Stop()
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub ConnectNTCS_LogsInReadsVersionAndCustomerButNoLicence()
        ' ConnectNTCS logs in, reads the version and the customer number, and stores the version
        ' as a hidden setting.
        Assert.True(ConnectNTCS(False))
        Assert.Equal("2024.27.25.10", ntcs_NTCSVersion)
        Assert.Equal("2024.27.25.10", dbGHOST.getSetting("hide_sys_ntcsversion"))
        Assert.Equal(47110, GhostLic.CustomerNumber)
        ' NtcsServer refuses all three licence checks.
        Assert.False(GhostLic.IsGhostLicenced Or GhostLic.IsSVSLicenced Or GhostLic.IsPackageLicenced)
    End Sub

    <Fact>
    Public Sub ExpiredSession_IsRenewedByTheWrapper()
        Assert.True(ntcs_login())
        ntcs_logout()
        ' The session was ended by the logout, yet this wrapper call succeeds, so the wrapper logs
        ' in again by itself.
        Assert.Equal("K1002", ntcs_GetSTNRPerson("09 123/4567").PersonenID)
        ' A wrong password makes login fail, so the credentials are really checked.
        sys_NTCS_Kennwort = "falsch"
        Assert.False(ntcs_login())
    End Sub

    <Fact>
    Public Sub GetMitarbeiter_FindsCustomerByTaxNumberAndResponsibleEmployee()
        Assert.True(ntcs_login())
        ' On success, getMitarbeiter fills the shared fields with the customer's firm and person
        ' id and with the responsible employee's firm and id.
        Assert.True(getMitarbeiter("123456789", 2))
        Assert.Equal({"1", "K1001", "1", "M02"}, {CStr(PER_FIRMENNR), PER_PERSONENID, CStr(ZUS_MIT_FIRMENNR), ZUS_MITARBEITERID})
        ' A failed lookup returns Nothing and leaves its reason in ntcs_errormsg. One number
        ' belongs to no customer; the other matches several.
        Assert.Null(ntcs_GetSTNRPerson("999999999"))
        Assert.Contains("kein Kunde", ntcs_errormsg)
        Assert.Null(ntcs_GetSTNRPerson("681234561"))
        Assert.Contains("mehrfach", ntcs_errormsg)
    End Sub

    <Fact>
    Public Sub FinOnLogins_ArriveEncryptedAndDecrypt()
        Assert.True(ntcs_login())
        Dim ov As BMDNTCSSOAP.TBMDGhostOnlineValuesObj() = ntcs_getOnlineValues()
        Assert.Equal(2, ov.Length)
        ' Login values arrive encrypted and only become readable through bmdecrypt.
        Assert.NotEqual("KANZLEI1", ov(0).FinOnlineBenutzer)
        Assert.Equal("KANZLEI1", bmdecrypt(ov(0).FinOnlineBenutzer))
        Dim fo = ntcs_getFinOn(2)
        ' The second login record comes with its participant, PIN and two-factor secret.
        Assert.Equal({"TN300400", "Pin-2222", "JBFHX9CSUMMI2IFV"}, {fo.Teilnehmer, fo.Pin, fo.TwoFactorSecret})
        Assert.Equal("fbws.kanzlei1", ntcs_getFBZugang(1).BenutzerWS)
    End Sub

    <Fact>
    Public Sub FirmenbuchLists_MapRegisterNumbersToCustomers()
        Assert.True(ntcs_login())
        ' Only the register numbers are compared, in the order the server lists them.
        Assert.Equal({"FN 123456a", "FN 98765z"}, ntcs_GetFBListe2().Select(Function(f) f.FirmenbuchNr))
        Dim p = ntcs_GetFirmenbuchPersonListe(New BMDNTCSSOAP.TBMDGhostGetFirmenbuchPersonRequest With {.Plz = "4020", .Geburtsdatum = #3/14/1975#}).Single()
        Assert.Equal("Anna", p.Vorname)
        ' When no person matches, the result is Nothing, not an empty list.
        Assert.Null(ntcs_GetFirmenbuchPersonListe(New BMDNTCSSOAP.TBMDGhostGetFirmenbuchPersonRequest With {.Plz = "4020", .Geburtsdatum = #1/1/1980#}))
    End Sub

    <Fact>
    Public Sub CreateAufgabeAndDokument_AreStoredWithTheirFile()
        Assert.True(ConnectNTCS(False))
        Assert.True(getMitarbeiter("123456789", 0))
        Dim pdf As String = Path.Combine(dir, "bescheid.pdf")
        File.WriteAllText(pdf, "%PDF-1.4 Bescheid")
        ' The skipped arguments keep their defaults; the file path and the type BES attach the PDF
        ' to the task.
        Assert.True(ntcs_createAufgabe("Bescheid eingelangt", 3, 1, , , , , pdf, "BES"))
        Assert.True(ntcs_createDokument("Bescheid", pdf, "BES", 2024))
        Dim ntcsDir As String = Path.Combine(dir, "ntcs")
        ' The task goes to the customer that getMitarbeiter found, and the document goes to
        ' employee M01.
        Assert.Equal("K1001", XDocument.Load(Directory.GetFiles(ntcsDir, "GhostCreateAufgabe2_*.xml").Single()).Root.<Kunde_ID>.Value)
        Assert.Equal("M01", XDocument.Load(Directory.GetFiles(ntcsDir, "GhostCreateDocument_*.xml").Single()).Root.<MitarbeiterID>.Value)
        ' Both calls must have delivered an unchanged copy of the PDF.
        Assert.Equal(2, Directory.GetFiles(ntcsDir, "*_bescheid.pdf").Count(Function(f) File.ReadAllText(f) = "%PDF-1.4 Bescheid"))
        ' With an unknown person id the document call fails, which shows it reads PER_PERSONENID
        ' at the time of the call.
        PER_PERSONENID = "unbekannt"
        Assert.False(ntcs_createDokument("Bescheid", pdf, "BES", 2024))
    End Sub

    <Fact>
    Public Sub DataboxEntries_AreGoneOnceMarkedRead()
        Assert.True(ntcs_login())
        Dim e As BMDNTCSSOAP.TBMDGhostFinOnDBXEntry() = ntcs_GhostDBXListEntries()
        Assert.Equal({501, 502}, e.Select(Function(x) x.PaketLfdNr))
        ' getXMLFehltext pulls the error text with index 1 out of the entry's XML string.
        Assert.Equal("Kennzahl 000 fehlt", getXMLFehltext(e(0).XMLString, 1))
        ' Once the entries are marked read, a second listing returns none.
        Assert.True(ntcs_GhostDBXmarkasread())
        Assert.Empty(ntcs_GhostDBXListEntries())
    End Sub

    <Fact>
    Public Sub Stapel_IsHandedOverAndFinishesOnlyWithItsFile()
        Assert.True(ntcs_login())
        Dim f As String = Path.Combine(dir, "VALNENEXGhost.txt")
        File.WriteAllText(f, "buchung")
        ' A batch whose file exists ends as finished; a missing file ends with an error status.
        Assert.Equal(BMDNTCSSOAP.TBMDSOAPTaskStatus.stsFinished, ntcs_getTaskStatus(ntcs_StartVALNENEXStapel(f)))
        Assert.Equal(BMDNTCSSOAP.TBMDSOAPTaskStatus.stsError, ntcs_getTaskStatus(ntcs_StartVALNENEXStapel(f & ".fehlt")))
        ' Only the existing file was delivered, with its content intact.
        Assert.Equal("buchung", File.ReadAllText(Directory.GetFiles(Path.Combine(dir, "ntcs"), "*_VALNENEXGhost.txt").Single()))
    End Sub
End Class

Imports Xunit

' The tax-office portal jobs from their handlers against the portal stand-in (data/finon.xml) and the accounting server.
Public Class FinOnTests
    Inherits Portal

    Private ReadOnly today As String = Format(Now, "ddMMyyyy")

    <Fact>
    Public Sub Abfrage_StoresBookingsAndTodaysBalance()
        Vm("123456789", 1)
        Dim id = NewTask("start_finon_abfrage;01012026;" & today & ";123456789")
        Assert.True(start_FinOn_abfrage(id, "01012026", today, "123456789", "", "ghost"))
        Assert.Equal("beendet", TaskValue(id, "state"))
        ' the 8 bookings of the period, and the marker of its start (before the first booking)
        Assert.Equal(8L, Sql(dir, "select count(*) from abgabenkonto where fastnr='123456789' and taskid=? and info<>'GHOSTZRFIX'", id))
        Assert.Equal(#1/1/2026#, Date.Parse(Sql(dir, "select belegdat from abgabenkonto where info='GHOSTZRFIX'")))
        Assert.Equal(4443.5, Sql(dir, "select saldo from vollmachtsspiegel where fastnr='12 345/6789'"))
    End Sub

    <Fact>
    Public Sub WrongPin_EndsAtThePortalsLoginAlert()
        Vm("331122334", 2)
        Sql(dir, "insert into finonlogins (FirmenNr,Teilnehmer,Benutzer,Pin,BenutzerWS,PinWS) values(2,'TN300400',?,?,'','')", encrypt("KANZLEI2"), encrypt("Pin-9999"))
        Dim id = NewTask("start_finon_abfrage;01012026;" & today & ";331122334")
        Assert.False(start_FinOn_abfrage(id, "01012026", today, "331122334", "", "ghost"))
        Assert.Equal("FEHLER!", TaskValue(id, "state"))
        Assert.Equal(6L, TaskValue(id, "errorcode"))
        Assert.Contains("LOGIN gesperrt", TaskValue(id, "errordescription"))
        Assert.Equal(0L, Sql(dir, "select count(*) from abgabenkonto"))
    End Sub

    <Fact>
    Public Sub LockedAccount_IsNotQueried()
        Vm("091234567", 1)
        Sql(dir, "insert into gesperrteabgabenkonten (fastnr) values('091234567')")
        Dim id = NewTask("start_finon_abfrage;01012026;" & today & ";091234567")
        Assert.False(start_FinOn_abfrage(id, "01012026", today, "091234567", "", "ghost"))
        Assert.Equal("FEHLER!", TaskValue(id, "state"))
        Assert.Contains("Keine Berechtigung", TaskValue(id, "errordescription"))
        Assert.Equal(0L, Sql(dir, "select count(*) from abgabenkonto"))
    End Sub

    <Fact>
    Public Sub Jahreszusammenstellung_StoresTheYearsSumsPerLevy()
        Vm("331122334", 2)
        Sql(dir, "insert into finon_abgabekonten (fastnr,art,text,konto) values('','U','Umsatzsteuer','3520')")
        Dim id = NewTask("start_finon_jahreszusammenstellung;331122334;2026")
        Assert.True(start_finon_jahreszusammenstellung(id, "331122334", "2026", "ghost"))
        Assert.Equal("beendet", TaskValue(id, "state"))
        Assert.Equal(4L, Sql(dir, "select count(*) from jahreszusammenstellung where taskid=?", id))
        Assert.Equal(5200.0, Sql(dir, "select betrag from jahreszusammenstellung where abgart='Umsatzsteuer'"))
        Assert.Equal(-4000.0, Sql(dir, "select betrag from jahreszusammenstellung where info like 'Zahlung%'"))
    End Sub
End Class

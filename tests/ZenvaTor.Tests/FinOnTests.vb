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
End Class

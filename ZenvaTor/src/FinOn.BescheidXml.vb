' Turns tax-assessment XML (Bescheidinformation/Bescheid nodes) into short German text and keeps
' it in the binfos table of dbGHOST, keyed by an id string. getXMLBescheidStr builds a one-line
' summary per assessment. saveXMLBescheidInfo writes one note per assessment under the key
' type_FASTNR_period_date. loadXMLBescheidInfoNotiz rebuilds that key from a BescheidInfo, reads
' the matching note and deletes it, so each stored note is handed out at most once.
Imports System.Web.Services
Imports System.Xml
Imports mx.nu
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography

Partial Public Class FinOn

    ''' <summary>
    ''' Returns the summaries joined by "|". On any exception it logs and returns whatever was built
    ''' before the failure.
    ''' </summary>
    Function getXMLBescheidStr(xmlfile As String) As String
        Dim res As String = ""
        Try
            Dim xmldocerg As New Xml.XmlDocument
            xmldocerg.Load(xmlfile)
            Dim nodes As XmlNodeList = xmldocerg.SelectNodes("/Bescheidinformation/Bescheid")
            For Each node As XmlNode In nodes
                If res <> "" Then res &= "|"
                Dim bsh As Object = Val(node("Spruchbetrag").InnerText)
                Dim bvz As Object = Val(node("Vorsoll").InnerText)
                ' Val reads a leading number with "." as the decimal point. Example: Spruchbetrag
                ' 1000 and Vorsoll 1200 give -200, which is shown as "Gutschrift € 200,00" in a
                ' German culture.
                bsh = bsh - bvz
                Dim nozg As Object = "Nachzahlung"
                If bsh < 0 Then
                    nozg = "Gutschrift"
                    bsh *= -1
                End If
                Dim sub1 As Object = node("Abgabenarttext").InnerText & "-" & node("Bescheidart").InnerText & " für " & node("Name").InnerText & " ("
                Dim sub2 As Object = nozg & Format(bsh, " € #,##0.00")
                Dim sub3 As Object = ", vom "
                Dim sub4 As Object = Format(cDate2(node("Bescheiddatum").InnerText), "dd.MM.yyyy")
                Dim sub5 As Object = ")"
                Dim subs As Object = sub1 & sub2 & sub3 & sub4 & sub5
                res &= subs
            Next
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message)
        End Try
        Return res
    End Function
    Function loadXMLBescheidInfoNotiz(bi As BescheidInfo) As String
        Dim btxt As String = ""
        Dim notnacht As String = ""
        Try
            Dim anba As String = bi.anbringen
            ' A two-character code is shortened to its first character plus the SQL wildcard "%"
            ' when isNumerisch accepts SubStr(anba,1,1). Keys whose fourth character is "_" are
            ' then excluded.
            If anba.Length = 2 Then
                If isNumerisch(SubStr(anba, 1, 1)) Then
                    anba = SubStr(anba, 0, 1) & "%"
                    notnacht = " AND Mid(idstr,4,1)<>'_'"
                End If
            End If
            ' Mirrors the key built in saveXMLBescheidInfo, for example fastnr 123456789 becomes
            ' "12_3456789". A match needs the stored Bescheiddatum text to be in yyyy-MM-dd form.
            Dim bid As String = anba & "_" & Format(getInt(bi.fastnr), "00_0000000") &
                "_" & bi.Bezugsjahr &
                "_" & Format(bi.DatumVom, "yyyy-MM-dd")
            ' In LIKE, each "_" in the key also matches any single character. When several rows
            ' match, the descending order makes the highest idstr win.
            Dim bsql As String = "select id,txt,idstr from binfos where(idstr like '" & bid.Replace("'", "''") & "'" & notnacht & ") order by idstr desc;"
            Dim bds As DataSet = dbGHOST.getDS(bsql)
            Dim bidb As Object = 0
            Dim bidstr As String
            If bds Is Nothing Then
                doLogDbg("Keine Bescheidinfo zu " & bid & " vorhanden.")
                Return btxt
            End If
            ' A DataSet with no rows makes Rows(0) throw here, and the catch then returns an empty
            ' string.
            bidb = bds.Tables(0).Rows(0).Item("id")
            btxt = bds.Tables(0).Rows(0).Item("txt")
            bidstr = bds.Tables(0).Rows(0).Item("idstr")
            If bidstr <> bid Then
                doLogDbg("Bescheidinfo mit ungleicher ID geholt. Bescheid: " & bid & ", BINFO: " & bidstr & " vorhanden.")
            Else
                doLogDbg("Bescheidinfo zu " & bid & " geholt.")
            End If
            ' The note that was read is deleted, so a second lookup for the same assessment finds
            ' nothing.
            If bidb > 0 Then
                dbGHOST.execSQL("delete from binfos where id=" & bidb & ";")
            End If
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "loadXMLBescheidInfo")
        End Try
        Return btxt
    End Function
    Function saveXMLBescheidInfo(xmlfile As String) As Boolean
        Dim ret As Boolean
        ' Placeholder template; each @name@ is replaced below with the values of one Bescheid
        ' node.
        Dim bmusterana As String = "@AbgArtTxt2@bescheid @Zeitraum@ vom @BDatum@ " & vbCrLf
        bmusterana &= "Festgesetzte @AbgArtTxt@ @Zeitraum@ @Betrag@ " & vbCrLf
        bmusterana &= "Bisher war vorgeschrieben @VSoll@"
        Try
            Dim xmldocerg As New Xml.XmlDocument
            xmldocerg.Load(xmlfile)
            Dim nodes As XmlNodeList = xmldocerg.SelectNodes("/Bescheidinformation/Bescheid")
            For Each node As XmlNode In nodes
                Dim fnr As Int64 = Val(node("FASTNR").InnerText)
                Dim BDat As String = node("Bescheiddatum").InnerText
                Dim ZR As String = node("Zeitraum").InnerText
                Dim aban As String = node("Abgabenart").InnerText
                Dim abatxt As String = node("Abgabenarttext").InnerText
                Dim tp As String = node("Bescheidart").InnerText
                Dim bsh As Object = Val(node("Spruchbetrag").InnerText)
                Dim bvz As Object = Val(node("Vorsoll").InnerText)
                Dim abatxt2 As Object = abatxt
                ' For advance payments the type text is replaced, and abatxt2 adds the genitive
                ' "s" used in front of "bescheid".
                If aban = "EVZ" Then
                    abatxt = "Einkommensteuervorauszahlung"
                    abatxt2 = abatxt & "s"
                ElseIf aban = "KVZ" Then
                    abatxt = "Körperschaftsteuervorauszahlung"
                    abatxt2 = abatxt & "s"
                End If
                ' A "U" type whose Bescheidart contains "Festsetzung" is stored under "FSU", so it
                ' is kept apart from other "U" notes.
                If aban = "U" And tp.Contains("Festsetzung") Then aban = "FSU"
                Dim bid As String = aban & "_" & Format(fnr, "00_0000000") &
                    "_" & ZR &
                    "_" & BDat
                Dim tst As String = bmusterana
                tst = tst.Replace("@AbgArtTxt@", abatxt)
                tst = tst.Replace("@AbgArtTxt2@", abatxt2)
                tst = tst.Replace("@Zeitraum@", ZR)
                tst = tst.Replace("@BDatum@", Format(cDate2(BDat), "dd.MM.yyyy"))
                tst = tst.Replace("@Betrag@", Format(bsh, "€ #,##0.00"))
                tst = tst.Replace("@VSoll@", Format(bvz, "€ #,##0.00"))
                ' Each node is inserted as it is processed, with no transaction, so rows written
                ' before an exception remain.
                dbGHOST.execSQL("insert into binfos (idstr,txt,dt) values ('" & bid.Replace("'", "''") & "','" & tst.Replace("'", "''") & "',now());")
                doLogDbg("Bescheidinfo erfolgreich gespeichert (" & bid & ")")
            Next
            ret = True
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message)
            ' In debug mode the last HTTP response is saved under the log folder, named after the
            ' XML file with "_fehler_" and a timestamp.
            If sys_debug_html Then
                saveDoc(inet.httpResponse, getAppPath() & "\log\" & xmlfile.Replace(".xml", "_fehler_" & dt2ts(Now) & ".xml"))
            End If
            GoTo back2
        End Try
        GoTo weiter
' Reached only from the catch block; the success path jumps past it to weiter with ret still True.
back2:
        ret = False
weiter:
        Return ret
    End Function
End Class

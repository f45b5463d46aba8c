Imports ZenvaTor.GHFX
Imports ZenvaTor.TaskFX

Partial Public Class FinOn

    ''' <summary>
    ''' Compares the incoming values with the stored mandate-mirror row for this tax number and
    ''' firm, then updates, resets or inserts that row. Only when a change or a new row is to be
    ''' reported (and quiet is False) does it create an NTCS task and add a line to eMailBody. The
    ''' return value tells the caller whether a change was reported.
    ''' </summary>
    Public Function checkVMS(cvals As String(), quiet As Boolean) As Boolean
        checkVMS = True
        Dim fastnr, bereich, team, vname, anschriftkurz, p90, steuer, zustell, _
            geld As Object, dst As String
        ' Both are set to empty strings and never change here, so every update and insert writes
        ' the same value for qab and qbis.
        Dim qab, qbis
        fastnr = n2s(cvals(0))
        bereich = n2s(cvals(2))
        team = n2s(cvals(3))
        vname = n2s(cvals(4))
        anschriftkurz = n2s(cvals(5)).Trim
        p90 = n2s(cvals(6))
        steuer = n2s(cvals(7))
        zustell = n2s(cvals(8))
        geld = n2s(cvals(9))
        qab = ""
        qbis = ""
        dst = n2s(cvals(12))
        Dim insertflag, updateflag
        insertflag = False
        updateflag = False

        Dim vms_sql As String
        vms_sql = ""

        Dim dbds As DataSet, new_appendix As String
        new_appendix = ""
        Dim finfirma As String
        finfirma = ""
        Dim emptydata As Boolean
        emptydata = False

        Dim update_ntcs_flag As Boolean
        ' Handed to each addChangeFromTo call, so one setting controls the detail of every change
        ' note.
        update_ntcs_flag = sys_VMSpiegel_Aenderungsdetailinfo

        ' The quote in fastnr is doubled before being placed in the SQL literal. A result that is
        ' not Nothing is treated as an existing row, and the code reads Rows(0) directly.
        dbds = dbGHOST.getDS("select * from vollmachtsspiegel where(fastnr='" + _
            Replace(fastnr, "'", "''") + "' and firma=" + finon_firma + ");")
        If Not dbds Is Nothing Then
            ' insertflag starts True for an existing row and is cleared only when all nine
            ' compared columns match. anschriftkurz is trimmed on both sides before comparing.
            insertflag = True
            'update
            If n2s(dbds.Tables(0).Rows(0).Item("bereich")) = bereich And _
                n2s(dbds.Tables(0).Rows(0).Item("team")) = team And _
               n2s(dbds.Tables(0).Rows(0).Item("vname")) = vname And _
               n2s(dbds.Tables(0).Rows(0).Item("anschriftkurz")).Trim = anschriftkurz And _
               n2s(dbds.Tables(0).Rows(0).Item("p90")) = p90 And _
               n2s(dbds.Tables(0).Rows(0).Item("steuer")) = steuer And _
               n2s(dbds.Tables(0).Rows(0).Item("zustell")) = zustell And _
               n2s(dbds.Tables(0).Rows(0).Item("geld")) = geld And _
              n2s(dbds.Tables(0).Rows(0).Item("dst")) = dst Then
                insertflag = False
            End If

            ' Each differing column adds a ",Label" entry to new_appendix. The leading comma is
            ' stripped later with Mid(…, 2).
            If insertflag = True Then
                If Not n2s(dbds.Tables(0).Rows(0).Item("bereich")) = bereich Then
                    new_appendix = ",Bereich" + addChangeFromTo(update_ntcs_flag, n2s(dbds.Tables(0).Rows(0).Item("bereich")), bereich)
                End If
                If Not n2s(dbds.Tables(0).Rows(0).Item("team")) = team Then
                    new_appendix = new_appendix + ",Team" + addChangeFromTo(update_ntcs_flag, n2s(dbds.Tables(0).Rows(0).Item("team")), team)
                End If
                If Not n2s(dbds.Tables(0).Rows(0).Item("vname")) = vname Then
                    new_appendix = new_appendix + ",Name" + addChangeFromTo(update_ntcs_flag, n2s(dbds.Tables(0).Rows(0).Item("vname")), vname)
                End If
                If Not n2s(dbds.Tables(0).Rows(0).Item("anschriftkurz")).Trim = anschriftkurz Then
                    new_appendix = new_appendix + ",Anschrift" + addChangeFromTo(update_ntcs_flag, n2s(dbds.Tables(0).Rows(0).Item("anschriftkurz")), anschriftkurz)
                End If
                If Not n2s(dbds.Tables(0).Rows(0).Item("p90")) = p90 Then
                    new_appendix = new_appendix + ",P90a" + addChangeFromTo(update_ntcs_flag, n2s(dbds.Tables(0).Rows(0).Item("p90")), p90)
                End If
                If Not n2s(dbds.Tables(0).Rows(0).Item("steuer")) = steuer Then
                    new_appendix = new_appendix + ",Steuervollmacht" + addChangeFromTo(update_ntcs_flag, n2s(dbds.Tables(0).Rows(0).Item("steuer")), steuer)
                End If
                ' A delivery change is listed only when the address also changed. Example: if only
                ' zustell differs, the row is still rewritten, but new_appendix stays empty, so
                ' the row is stored with notify=0 and nothing is reported.
                If (Not n2s(dbds.Tables(0).Rows(0).Item("zustell")) = zustell) AndAlso _
                    Not n2s(dbds.Tables(0).Rows(0).Item("anschriftkurz")).Trim = anschriftkurz Then
                    new_appendix = new_appendix + ",Zustellvollmacht" + addChangeFromTo(update_ntcs_flag, n2s(dbds.Tables(0).Rows(0).Item("zustell")), zustell)
                End If
                If Not n2s(dbds.Tables(0).Rows(0).Item("geld")) = geld Then
                    new_appendix = new_appendix + ",Geldvollmacht" + addChangeFromTo(update_ntcs_flag, n2s(dbds.Tables(0).Rows(0).Item("geld")), geld)
                End If
                If Not n2s(dbds.Tables(0).Rows(0).Item("dst")) = dst Then
                    new_appendix = new_appendix + ",DST " + addChangeFromTo(update_ntcs_flag, n2s(dbds.Tables(0).Rows(0).Item("dst")), dst)
                End If

                ' Every column is rewritten, not only the changed ones, and updatedt is set to the
                ' current time.
                vms_sql = "update vollmachtsspiegel set "
                vms_sql = vms_sql + "bereich=" + NE2NULL(bereich) + ","
                vms_sql = vms_sql + "team=" + NE2NULL(team) + ","
                vms_sql = vms_sql + "vname='" + Replace(vname, "'", "''") + "',"
                vms_sql = vms_sql + "anschriftkurz='" + Replace(empty2spc(anschriftkurz), "'", "''") + "',"
                vms_sql = vms_sql + "p90=" + NE2NULL(p90) + ","
                vms_sql = vms_sql + "steuer=" + NE2NULL(steuer) + ","
                vms_sql = vms_sql + "zustell=" + NE2NULL(zustell) + ","
                vms_sql = vms_sql + "geld=" + NE2NULL(geld) + ","
                vms_sql = vms_sql + "qab=" + NE2NULL(qab) + ","
                vms_sql = vms_sql + "qbis=" + NE2NULL(qbis) + ","
                vms_sql = vms_sql + "dst=" + NE2NULL(dst) + ","
                vms_sql = vms_sql + "updatedt=" + dt2str(Now()) + ","
                ' When the stored dst is empty, or no change was listed, the update still runs.
                ' However, notify is 0, and insertflag is cleared, so no task or mail line is
                ' produced and the function returns False.
                If n2s(dbds.Tables(0).Rows(0).Item("dst")) = "" Or new_appendix = "" Then
                    insertflag = False
                    vms_sql = vms_sql + "notify=0,"
                Else
                    vms_sql = vms_sql + "notify=1,"
                End If
                vms_sql = vms_sql + "firma=" + finon_firma
                vms_sql = vms_sql + " where(fastnr='" + Replace(fastnr, "'", "''") + "' and firma=" + finon_firma + ")"
                dbGHOST.execSQL(vms_sql, "", False)
            Else
                ' With all columns equal, only notify is reset to 0.
                vms_sql = "update vollmachtsspiegel set notify=0 where(fastnr='" + Replace(fastnr, "'", "''") + "' and firma=" + finon_firma + ")"
                dbGHOST.execSQL(vms_sql, "", False)
            End If
        Else
            ' No row exists for this firm. Rows with the same tax number in other firms are
            ' searched, newest id first. That firm number goes into the note, and the "mehrfach"
            ' marker is later checked to switch the task text.
            dbds = dbGHOST.getDS("select * from vollmachtsspiegel where(fastnr='" + Replace(fastnr, "'", "''") + "' and firma<>" + finon_firma + ") order by id desc;")
            If Not dbds Is Nothing Then
                finfirma = dbds.Tables(0).Rows(0).Item("firma").ToString
                new_appendix = String.Format(",Neuanlage (mehrfach! zuletzt bei Firma {0})", finfirma)
            Else
                new_appendix = ",Neuanlage"
            End If
            Dim insertvmsflag As Boolean
            insertvmsflag = True
            updateflag = True
            ' New rows are written with notify=1 and istangemeldet=1. insertflag is then True, so
            ' a new entry is always reported unless quiet is set.
            vms_sql = "insert into vollmachtsspiegel (dst,fastnr,bereich,team,vname,anschriftkurz,p90,steuer,zustell,geld,qab,qbis,updatedt,notify,firma,istangemeldet) values("
            vms_sql = vms_sql + "'" + Replace(dst, "'", "''") + "',"
            vms_sql = vms_sql + "'" + Replace(fastnr, "'", "''") + "',"
            vms_sql = vms_sql + NE2NULL(bereich) + ","
            vms_sql = vms_sql + NE2NULL(team) + ","
            vms_sql = vms_sql + "'" + Replace(vname, "'", "''") + "',"
            vms_sql = vms_sql + "'" + Replace(empty2spc(anschriftkurz), "'", "''") + "',"
            vms_sql = vms_sql + NE2NULL(p90) + ","
            vms_sql = vms_sql + NE2NULL(steuer) + ","
            vms_sql = vms_sql + NE2NULL(zustell) + ","
            vms_sql = vms_sql + NE2NULL(geld) + ","
            vms_sql = vms_sql + NE2NULL(qab) + ","
            vms_sql = vms_sql + NE2NULL(qbis) + ","
            vms_sql = vms_sql + dt2str(Now()) + ","
            vms_sql = vms_sql + "1," + finon_firma + ",1)"
            dbGHOST.execSQL(vms_sql, "", False)
            insertflag = True
        End If

        ' quiet suppresses only the task and the mail line. All database writes above have already
        ' happened.
        If insertflag = True And quiet = False Then
            emptydata = False
            ' Spaces and slashes are removed from the tax number first, so "12 345/6789" is looked
            ' up as "123456789". If no employee is found, only the error status is set, yet the
            ' mail line below is still appended.
            If Not SOAP_NTCS.getMitarbeiter(Replace(Replace(fastnr, " ", ""), "/", ""), CInt(zu_vmspiegel_zu_mitarb_bereich), True) Then
                setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop", "")
            Else
                Dim aufg_subject, qwhere As String
                qwhere = ""
                ' Mid(new_appendix, 2) drops the leading comma, so ",Team,Name" appears as
                ' "Team,Name".
                aufg_subject = "Die Vollmacht für " + vname + ", " + anschriftkurz + " (" + fastnr + ") wurde verändert (" + Mid(new_appendix, 2) + ")!"
                ' For a registration already found at another firm, the subject names that firm.
                ' The warning text travels in qwhere to ntcs_createAufgabe.
                If new_appendix.Contains("mehrfach") Then
                    aufg_subject = String.Format("Für die FAStNr {0} wurde für Firma {1} bereits eine Vollmacht angemeldet. Bitte beachten sie die Informationen im Text dieser Aufgabe!", fastnr, finfirma)
                    qwhere = "ACHTUNG! Mehrfach bei der Finanzbehörde gemeldete Vertretungsvollmachten können dazu führen, dass Informationen zu dieser Steuernummer von VALNENEXGhost automatisiert mehr als einmal verarbeitet werden. Beispielsweise können Bescheide mehrfach erfasst und eine entsprechende Fristen erstellt werden."
                End If

                SOAP_NTCS.ntcs_createAufgabe(aufg_subject, CInt(zu_vollmachtsspiegel_aufgabe_kategorienr), 2, CInt(sys_aufgabe_erinnerungtage), _
                                   "GR", 1, 500, "", zu_vollmachtsspiegel_aufgabe_dokkat, "",
                                   qwhere, False)

            End If
            ' eMailBody is appended to, not replaced, so each reported entry adds one line to the
            ' text that is shared across calls.
            eMailBody = eMailBody + "*) " + fastnr + " " + vname + ", " + anschriftkurz + " (" + Mid(new_appendix, 2) + ")" + vbNewLine
        End If
        ' The True set at the start is overwritten here, so a normal return is True only when a
        ' change or a new row was reported.
        checkVMS = CBool(insertflag)
    End Function
End Class

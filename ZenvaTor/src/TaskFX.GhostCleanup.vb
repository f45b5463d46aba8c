' Keeps the program's database and working folders trimmed, and waits for the NTCS SOAP service to
' become reachable. GhostCleanup runs at most once per calendar day, gated by the stored setting
' hide_sys_filecleanup. It deletes aged rows from several tables, removes old files from export,
' archive, log, temp and download folders, and runs a monthly Abgabenkonto fix gated by
' hide_sys_abgkntofix. start_waitforntcs polls ConnectNTCS every 10 seconds and reports progress
' through setTaskStatus. If no connection succeeds within seven days, it sends a status mail and
' calls GhostStop.
Imports System
Imports System.Threading
Imports System.Drawing.Printing
Imports System.IO.Ports
Imports System.Diagnostics
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports System.Data
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.Security.AccessControl
Imports ZenvaTor.BMDNTCS
Imports System.IO.Directory
Imports ZenvaTor.GhostFX
Imports ZenvaTor.DBAccess

Partial Module TaskFX
    Public Sub GhostCleanup()
        ' The default "1" never equals a real date, so the first run always cleans.
        Dim dtLastFilecleanup As String = dbGHOST.getSetting("hide_sys_filecleanup", "1", False, "s", "")
        ' Dividing by 1 turns both strings into numbers, so "20240315" compares as 20240315. Any
        ' later day triggers the run, and so does an earlier day if the clock goes back.
        If Format(Now, "yyyyMMdd") / 1 <> dtLastFilecleanup / 1 Then
            Try
                dbGHOST.execSQL("delete from savedmd5 where(typ='FOPW' and (dt is null or dt<" & dt2str(DateAdd(DateInterval.Day, -7, Now)) & "));", "", False)
                dbGHOST.execSQL("delete from savedmd5 where(typ='BESCH' and dt<" & dt2str(DateAdd(DateInterval.Day, -46, Now)) & ");", "", False)
                dbGHOST.execSQL("delete from errors where dt<=" & dt2str(Date.Now.AddDays(-7)) & ";", "", False)
                dbGHOST.execSQL("delete from lohnzettel where dt<=" & dt2str(Date.Now.AddHours(-8)) & ";", "", False) 'geht nach 6 Stunden von status "L_" in "LFIX" über
                dbGHOST.execSQL("delete from binfos where(dt<" & dt2str(DateAdd(DateInterval.Day, -46, Now)) & ");", "", False)
                dbGHOST.execSQL("delete from deltasks where(closedat<" & dt2str(DateAdd(DateInterval.Day, -46, Now)) & ");", "", False)
                dbGHOST.execSQL("delete from zahlungsplan where dt<=" & dt2str(Date.Now.AddMonths(-6)) & ";", "", False)
                ' The retention here is counted in years, taken from
                ' zu_WEBEKU_beitragskonto_speicherdauer, while the other tables use fixed day or
                ' month limits.
                dbGHOST.execSQL("delete from gkkbeitragskonto where(Buchungsdatum<" & dt2str(DateAdd(DateInterval.Year, zu_WEBEKU_beitragskonto_speicherdauer * -1, Now)) & ");", "", False)

                cleanupOldFiles(14, finon_autoverbuchen_verzeichnis, ".csv", False, "", False)
                cleanupOldFiles(14, finon_autoverbuchen_verzeichnis, ".org", False, "", False)
                cleanupOldFiles(30, finon_autoverbuchen_verzeichnis, ".err", False, "", False)
                If sys_FinOnLogArchiv_Monate > 0 Then
                    ' Converts the month setting into the day count that cleanupOldFiles expects.
                    ' For example, 3 months back from 15 May is 15 Feb, which gives 89 days, so
                    ' the count follows the actual month lengths.
                    cleanupOldFiles(DateDiff(DateInterval.Day, DateAdd(DateInterval.Month, sys_FinOnLogArchiv_Monate * -1, Now), Now), finon_archivpfad, ".csv", False, "", False)
                Else
                    ' A value of 0 or less skips the archive cleanup. A debug error is logged only
                    ' when the installation is licensed.
                    If GhostLic.IsGhostLicenced Then doLogErr("Für die Einstellung 'System -> FinOnLogArchiv Monate' muss ein gültiger Wert >0 eingegeben werden!", "", False, "Debug")
                End If

                If zu_Firmencompass_Archiv_Tage > 0 Then
                    cleanupOldFiles(zu_Firmencompass_Archiv_Tage, dok_basispfad & "\firmencompass\", "", False, "", False)
                    cleanupOldFiles(zu_Firmencompass_Archiv_Tage, dok_basispfad & "\firmenbuch\", "", False, "", False)
                Else
                    If GhostLic.IsGhostLicenced Then doLogErr("Für die Einstellung 'Zuordnungen -> Firmencompass Archiv Tage' muss ein gültiger Wert >0 eingegeben werden!", "", False, "Debug")
                End If

                cleanupOldFiles(7, getAppPath() & "\temp\", "", False, "", False)
                cleanupOldFiles(sys_logdays, getAppPath() & "\log\", "", False, "", False)
                ' Unlike the other calls, this one passes an age of 0 together with a ".zip"
                ' filter, True and a "logs_" argument.
                cleanupOldFiles(0, getAppPath() & "\log\", ".zip", True, "logs_", False)

                cleanupOldFiles(zu_databox_archiv_tage, dok_basispfad & "\archiv\databox\", "", False, "", False)
                cleanupOldFiles(zu_databox_archiv_tage, dok_basispfad & "\databox\", "", False, "", False)

                cleanupOldFiles(1, getAppPath() & "\Setup\download\", "", False, "", False)

                Dim l_hide_sys_abgkntofix As String = dbGHOST.getSetting("hide_sys_abgkntofix", "202406", False, "s", "")
                ' Runs at most once per month. Because the default is "202406", the fix first ran
                ' in any month after June 2024.
                If Format(Now, "yyyyMM") / 1 > l_hide_sys_abgkntofix / 1 Then
                    Dim transDT As Date = Date.Now
                    transDT = transDT.Date
                    ' Example: on 2025-03-10 with a limit of 24 months, transDT becomes 2023-03-10
                    ' and the cutoff lastTransDT becomes 2023-03-09.
                    transDT = transDT.AddMonths(-finon_abgabenkonto_monate_max)
                    Dim lastTransDT = transDT.AddDays(-1)

                    dbGHOST.execSQL("delete from abgabenkonto where belegdat<" & dt2str(lastTransDT) & ";", "", False)
                    ' The per-tax-number minimum is read after the delete, so it reflects only the
                    ' rows that remain.
                    Dim lDS As DataSet = dbGHOST.getDS("SELECT fastnr,min(belegdat),max(belegdat) from abgabenkonto group by fastnr;")
                    Dim lCount As Integer = 0
                    If lDS IsNot Nothing Then
                        doLogDbg("Abgabenkonto cleanup fix gestartet...", "", "Debug", False)
                        For Each dr As DataRow In lDS.Tables(0).Rows
                            ' Groups with a null fastnr get neither a marker nor a marker cleanup.
                            If Not IsDBNull(dr.ItemArray(0)) Then
                                Dim fastnr As String = dr.ItemArray(0)
                                Dim minDt As Date = CType(dr.ItemArray(1), Date)
                                Dim maxDt As Date = CType(dr.ItemArray(2), Date)
                                ' If the earliest remaining booking is after the cutoff, a
                                ' zero-amount GHOSTZRFIX row is added on the cutoff date. This
                                ' makes the account's history start at the same date for every tax
                                ' number.
                                If minDt > lastTransDT Then
                                    dbGHOST.execSQL("insert into abgabenkonto (belegdat,betrag,info,fastnr) values(" & dt2str(lastTransDT) & ",0,'GHOSTZRFIX','" & fastnr.Replace("'", "''") & "')", "", False)
                                    lCount += 1
                                End If
                                ' Only markers strictly after the cutoff are removed. The marker
                                ' just inserted on lastTransDT therefore survives, while markers
                                ' left from earlier months with a later cutoff are dropped.
                                dbGHOST.execSQL("delete from abgabenkonto where(info='GHOSTZRFIX' and fastnr='" & fastnr.Replace("'", "''") & "' and belegdat>" & dt2str(lastTransDT) & ");", "", False)
                            End If
                        Next
                        doLogDbg($"Abgabenkonto cleanup fix beendet.({lCount})", "", "Debug", False)
                    End If
                    ' The month is stored only if the fix got through without an exception, so a
                    ' failed fix is retried on the next daily run.
                    dbGHOST.saveSetting("hide_sys_abgkntofix", Format(Now, "yyyyMM"))
                End If

            Catch ex As Exception
                doLogErr("Exception:" & ex.Message, "", False, "Debug")
            End Try
            ' Saved outside the Try block, so the daily cleanup counts as done even if an
            ' exception interrupted it.
            dbGHOST.saveSetting("hide_sys_filecleanup", Format(Now, "yyyyMMdd"))
        End If

    End Sub

    Public Sub start_waitforntcs(TaskID)
        doLogDbg("Warte auf Verbindung zum NTCS SOAP Dienst...", "", "Debug", False)
        Dim ntcsconected As Boolean = False
        ' 6 × 60 × 24 × 7 = 60480 passes of 10 seconds each add up to 604800 seconds, or seven
        ' days, not counting the time spent in ConnectNTCS.
        For n As Integer = 1 To 6 * 60 * 24 * 7 ' 24/7 * 7 Tage
            setTaskStatus(TaskID, "läuft", "Prüfe auf Verbindung zum NTCS SOAP Dienst...", "run", "")

            ntcsconected = ConnectNTCS(False)

            If Not ntcsconected Then
                ' True only when n is a multiple of 30. Thirty passes of 10 seconds equal 5
                ' minutes, so the failure status is shown every 5 minutes.
                If n / 30 - Math.Floor(n / 30) = 0 Then 'alle 5 Minuten
                    setTaskStatus(TaskID, "läuft", "Keine Verbindung zum NTCS SOAP Dienst möglich! (" & Format(Now, "HH:mm") & ")", "stop", "")
                End If
            Else
                setTaskStatus(TaskID, "beendet", "Verbindung zum NTCS SOAP Dienst erfolgreich wiederhergestellt!", "success", "")
                ' Leaves the loop with ntcsconected True, which skips the shutdown path below.
                Exit For
            End If
            Thread.Sleep(10000) 'Alle 10 Sekunden warten
        Next

        If Not ntcsconected Then
            doLogErr("Es konnte innerhalb von 7 Tagen keine erfolgreiche Verbindung zum NTCS SOAP Dienst hergestellt werden! BMDGhost wird nun beendet...", "", False, "Debug")
            Dim email As String = getFirmaEMailStr(sys_ghostinfo_email, "")
            ' The address is checked only for the presence of an "@". Without one, no mail is
            ' sent, but the program still stops.
            If Not email.Contains("@") Then
                doLogErr("Keine Info eMail eingetragen!", "", False, "Debug")
                setTaskStatus(TaskID, "beendet", "Info eMail fehlt!", "stop", "")
            Else
                setTaskStatus(TaskID, "läuft", "Sende Statusinfo an " & email, "run", "")
                sendMail(email, "Statusinfo", "Es konnte innerhalb von 7 Tagen keine erfolgreiche Verbindung zum NTCS SOAP Dienst hergestellt werden! BMDGhost wurde deshalb beendet. Bitte überprüfen Sie die Dienste und starten Sie dann BMDGhost neu.", "", True, "", False)
                setTaskStatus(TaskID, "beendet", "Statusinfo gesendet.", "success", "")
            End If
            ' Reached after seven failed days whether or not the mail was sent.
            GhostStop()
        End If
    End Sub

End Module

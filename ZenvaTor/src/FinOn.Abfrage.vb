' Runs one tax-account query for the client tax number klStNr over the date range ZRab to ZRbis,
' reporting each outcome through TaskFX under TaskID. It first rejects empty or blocked numbers
' and reads the company, last query date and balance from vollmachtsspiegel. If the optimisation
' is on and the last query was today, it only re-tags the stored abgabenkonto rows. Otherwise it
' must log in before any page request, then fill the kontoCommand form, submit it and log out
' before finon_Abfrage_scanPage runs. getFinOnTable finds a heading panel in returned HTML by its
' title prefix.
Imports Microsoft.AspNetCore.Cryptography.KeyDerivation
Imports Newtonsoft
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Web

Imports HtmlAgilityPack
Imports System.Runtime.CompilerServices.RuntimeHelpers
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Globalization
Imports ZenvaTor.GHFX
Imports ZenvaTor.USPSVSHelper
Imports System.Net

Partial Public Class FinOn

    ''' <summary>
    ''' Every early exit returns False (fret never changes), and True is returned only after the
    ''' stored-rows shortcut or after the page scan.
    ''' </summary>
    Public Function finon_Abfrage()
        Dim fret As Object = False
        taskCount()

        ' The balance and its date are reset for each run, so a value from an earlier client stays
        ' out unless the stored row has a letzteabfrage.
        agk_saldo = 0
        agk_saldo_date = DateTime.Now

        If Trim(klStNr) = "" Then
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, "")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "Fehlende Steuernummer! Abfrage kann nicht durchgeführt werden!", "stop")
            Return fret
        End If
        ' Any non-Nothing result counts as blocked, and the number is matched with LIKE after its
        ' quotes are doubled.
        If dbGHOST.getDS("SELECT fastnr from gesperrteabgabenkonten where fastnr like '" & Replace(CStr(klStNr), "'", "''") & "'") IsNot Nothing Then
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, "Keine Berechtigung zur Abgabenkontenabfrage für dieses Steuernummer!")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Berechtigungs Fehler.", "stop")
            doLogErr("Keine Berechtigung zur Abfrage der Steuernummer {" & hideLast(klStNr, 3) & "}")
            Return False
        End If

        Dim klSTnr1 As Object
        ' Builds the formatted number used in vollmachtsspiegel, e.g. "123456789" becomes "12
        ' 345/6789" (first 2, next 3, last 4 characters).
        klSTnr1 = Left(klStNr, 2) & " " & Mid(klStNr, 3, 3) & "/" & Right(klStNr, 4)
        ' Defaults to one year ago, so the today check below fails when no last query date is
        ' stored.
        Dim lastRK As Date = Date.Today.AddYears(-1)
        Dim z As DataSet = dbGHOST.getDS("SELECT firma,letzteabfrage,saldoper,saldo from vollmachtsspiegel where fastnr like '" _
                            & Replace(CStr(klSTnr1), "'", "''") & "' and p90 like 'J%';")
        If z IsNot Nothing Then
            ' Only the first matching row is used.
            finon_firma = z.Tables(0).Rows(0)("firma")
            Try
                If Not IsDBNull(z.Tables(0).Rows(0)("letzteabfrage")) Then
                    lastRK = CDate(z.Tables(0).Rows(0)("letzteabfrage"))
                    ' Uses the German number format, so text such as "1.234,56" becomes 1234.56.
                    agk_saldo = Convert.ToDouble(z.Tables(0).Rows(0)("saldo"), CultureInfo.CreateSpecificCulture("de-DE"))
                    agk_saldo_date = CDate(z.Tables(0).Rows(0)("saldoper"))
                End If
            Catch ex As Exception
                ' A conversion error is only logged, and the run goes on with whatever values were
                ' already set.
                doLogErr("Exception:" & ex.Message)
            End Try
        Else
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorOther, "FinOn Zugangsdaten konnten nicht ermittelt werden.")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Zugangsdaten konnten nicht ermittelt werden.", "stop")
            doLogErr("Firma zur Steuernummer {" & hideLast(klStNr, 3) & "} nicht ermittelbar. (§90a BAO)")
            Return False
        End If

        ' Skips the online query when data was already fetched today, and reassigns the stored
        ' rows in the range (ZRab/ZRbis parsed as ddMMyyyy) to this task.
        If finon_abgabenkonto_abfrageoptimierung And Date.Today = lastRK.Date Then
            doLogDbg("Abfrageoptimierung Abgabenkonto aktiv!")
            dbGHOST.execSQL("update abgabenkonto set taskid='" & Replace(CStr(TaskID), "'", "''") & "' where belegdat>=" & dt2str(myCDate(ZRab, "ddMMyyyy")) & " and belegdat<=" & dt2str(myCDate(ZRbis, "ddMMyyyy")) & " and fastnr='" & Replace(CStr(klStNr), "'", "''") & "';")
            TaskFX.setTaskStatus(TaskID, "beendet", "FinOn Abfrage erfolgreich beendet.", "success")
            TaskFX.updateTaskProgressVal(TaskID, 100)
            Return True
        End If
        ' When getFinOnLogin returns False, the run returns without setting a task status here.
        If getFinOnLogin() Then
            TaskFX.setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run")
            If Not finon_login() Then
                TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Abfrage Fehler.", "stop")
                Return fret
            End If
        Else
            Return fret
        End If
        Dim abfrageStNr As Object = klStNr
        ' The request key from the login replaces the @reqkey@ placeholder in the account page
        ' path.
        Dim kontoUrl = finon_base_url & finon_page_steuerkonto.Replace("@reqkey@", finon_reqkey)

        TaskFX.setTaskStatus(TaskID, "läuft", "Initialisierung Klient " & hideLast(abfrageStNr, 3) & "...", "run")
        If Not inet.getURL(kontoUrl) Then
            If inet.httpStatusCode = HttpStatusCode.Unauthorized Then
                output401Error(kontoUrl)
            End If
            doLogErr("Abfrage Fehler bei Initialisierung")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, FinOnErrorMessage)
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop")
            finon_logout()
            Return fret
        End If

        Dim frmdata As Object = inet.getFormFields(inet.httpResponse, "kontoCommand")
        If frmdata Is Nothing Then
            ' The page without the form is saved under the log folder with a timestamped name,
            ' which keeps it for inspection.
            saveDoc(inet.httpResponse, getAppPath() & "\log\finon_abfrage_" & hideLast(abfrageStNr, 3) & "_" & dt2ts(Now()) & ".htm")
            doLogErr("Formulardaten nicht gefunden!")
            TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, "")
            TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop")
            finon_logout()
            Return fret
        End If

        ' Keeps the requested range so that abgabenkontoZRFix gets it as it was before the
        ' stored-data processing and the scan.
        Dim oldZRab = ZRab
        Dim oldZRbis = ZRbis

        processStoredAbgKontoData()

        If Not skipAbgKtoAbfrage Then
            ' suchob auf klSTnr setzen
            inet.setArrField(frmdata, "suchob", abfrageStNr)
            ' The range values go into the form unchanged, in the same text form they were given.
            inet.setArrField(frmdata, "sabfrbubta", ZRab)
            inet.setArrField(frmdata, "sabfrbubtb", ZRbis)

            ' form data zu url
            kontoUrl = remdblslash(finon_base_url & Mid(frmdata(1), 2))

            ' Element 1 holds the form action, whose path without its first character is already
            ' part of kontoUrl, so it is blanked before the request string is built.
            frmdata(1) = "" ' formURL löschen

            Dim contURL = inet.makeURLString(frmdata, True)
            TaskFX.setTaskStatus(TaskID, "läuft", "Abfrage Klient " & hideLast(abfrageStNr, 3) & " von " & ZRab & " bis " & ZRbis & "...", "run")
            If inet.getURL(kontoUrl, , , , contURL) Then
                ' Keeps the result page in saveWebpage.
                saveWebpage = inet.httpResponse
                If sys_debug_html Then
                    saveDoc(inet.httpResponse, getAppPath() & "\log\finon_abfrage1_" & hideLast(abfrageStNr, 3) & "_" & dt2ts(Now()) & ".htm")
                End If
                ' An error block reported by the service counts as a failed query even though the
                ' HTTP request succeeded.
                If getFinOnErrorsDIV(False) Then
                    doLogDbg("FinOnError", "finon_abfrage")
                    TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, FinOnErrorMessage)
                    TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop")
                    finon_logout()
                    Return fret
                End If

            Else
                doLogErr("Abfrage Fehler")
                TaskFX.updateTaskError(TaskID, TaskErrors.ErrorFinOn, FinOnErrorMessage)
                TaskFX.setTaskStatus(TaskID, "FEHLER!", "FinOn Fehler.", "stop")
                finon_logout()
                Return fret
            End If
        End If
        finon_logout() 'explizit abmelden, da jetzt durchners. VA angemeldet wird!
        ' The scan runs after logout, whether or not the online query was skipped.
        Dim ac As Object = finon_Abfrage_scanPage(abfrageStNr, , , True)
        abgabenkontoZRFix(oldZRab, oldZRbis)

        TaskFX.setTaskStatus(TaskID, "beendet", "FinOn Abfrage erfolgreich beendet.", "success")
        Return True
    End Function





    '<Description> Parameter: <h2><span>Selbstberechnungszeiträume</span></h2>
    Public Function getFinOnTable(pdata As String, title As String) As HtmlAgilityPack.HtmlNode
        Dim html As String = pdata
        Dim doc As New HtmlDocument
        doc.LoadHtml(html)
        ' Selects the heading div of each primary panel, so a match can return the whole panel
        ' through its parent.
        Dim myDivs = doc.DocumentNode.SelectNodes("//div[contains(@class, 'panel panel-primary')]/div[@class='panel-heading']")
        If IsNothing(myDivs) Then Return Nothing
        Dim anz = myDivs.Count

        For Each div In myDivs
            Dim titleNode = div.SelectSingleNode("./h2/span")
            ' Headings without an h2/span title are skipped.
            If titleNode Is Nothing Then Continue For
            Dim div_title = titleNode.InnerText.Trim()
            ' Prefix match, and the first matching panel wins, e.g. a title of
            ' "Selbstberechnungszeiträume" also matches a longer heading that starts with it.
            If div_title.StartsWith(title) Then
                Return div.ParentNode
            End If
        Next
        ' Nothing is returned both when no panel exists and when no title matches.
        Return Nothing
    End Function


End Class

Imports System.Net

Partial Module TaskFX

	Public Sub start_Update_Check(TaskID As Object)
		Dim writedl2file As Boolean = False
		Dim NETConn As New Internet
		setTaskStatus(TaskID, "läuft", "Prüfe auf neue Programmversion...", "run", "")
		' A customer number of -1 ends the check before any cleanup, base-info refresh or service
		' call, and leaves the task stopped.
		If GhostLic.CustomerNumber = -1 Then
			doLogErr("Updatefunktion derzeit gesperrt. Keine Verbindung zum NTCS Service!", "UPDATE", False, "Debug")
			setTaskStatus(TaskID, "beendet", "Updatefunktion derzeit gesperrt!", "stop", "")
			Exit Sub
		End If
		GhostCleanup()
		If Not sys_debug_fullstring.IndexOf("noNTCS", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
			ntcs_getBaseInfos()
		End If
		' The encrypted customer number is computed once and reused, both as the license field in
		' the service request and as the lic parameter of the download URL.
		Dim l As Object = encrypt(GhostLic.CustomerNumber)
		If isvalidSetting(sys_update_notifyadmin) = False Then
			sys_update_notifyadmin = GhostLic.CustomerNumber & "@update-portal.example"
		End If
		ServicePointManager.Expect100Continue = True
		' These settings are process-wide, so every later ServicePointManager-based connection in
		' the process also uses TLS 1.2.
		ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
		Dim strZipPath As String = String.Empty
		Dim ghostupdate As VALNENEXGhostSupport.VALNENEXGhostSupportServicePortTypeClient = Nothing
		Try
			ghostupdate = New VALNENEXGhostSupport.VALNENEXGhostSupportServicePortTypeClient
			Dim customer As New VALNENEXGhostSupport.Customer
			customer.AppID = My.Application.Info.ProductName
			customer.AppVersion = GhostLic.Version
			GhostLic.DBVersion = dbGHOST.getSetting("hide_sys_dbversion", "0", False, "s", "")
			customer.DBVersion = GhostLic.DBVersion
			customer.NTCSSOAPVersion = GhostLic.NTCSSOAPVersion
			customer.LicenseCount = GhostLic.LicenceCount
			customer.ActiveLicences = GhostLic.ActiveLicences
			Dim upd_Status As VALNENEXGhostSupport.status
			Dim dnetinfo As String = GetDotNetVersions()
			' The fields are joined with semicolons, so semicolons inside the mail setting become
			' commas to keep the field count fixed.
			Dim msg As String = My.Computer.Name & ";" & My.Computer.Info.OSFullName & ";" & My.Computer.Info.OSVersion & ";" & makeGB(My.Computer.Info.AvailablePhysicalMemory) & "/" & makeGB(My.Computer.Info.TotalPhysicalMemory) & ";" & ntcs_DatabaseAlias & ";" & Replace(sys_ghostinfo_email, ";", ",")
			msg = msg & ";" & dnetinfo
			customer.TList = tob64s(getTaskList(True, False))
			customer.TCount = tob64s(getTaskCount())
			customer.Message = encrypt(msg)
			customer.License = l
			customer.eMailAdmin = sys_update_notifyadmin

			'#Change 16.11.2022 SVSCounter
			Dim tsvscount As String = ""

			'1. simple SVSCount -> ;monat,Anzahl SVNR

			Dim SVSCount1m As New List(Of SVSCounter)
			' The window covers the current month and the three months before it, counting
			' distinct SVNR values per month after excluding the listed info texts.
			Dim tdb As DataSet = dbGHOST.getDS($"select monat,count(SVNR) as anzahl from (select format(dt,'yyyymm') as monat,SVNR from SVSProtokoll where ( format(dt,'yyyymm')>=format(DATEADD('m',-{3},Now()),'yyyymm') and (info is null or (info not like 'Fehler: ausgenommen' and info not like 'angemeldet' and info not like 'Fehler: angemeldet'))) group by format(dt,'yyyymm'),SVNR) group by monat;")
			If Not tdb Is Nothing Then
				Dim drw As DataRow
				For Each drw In tdb.Tables(0).Rows
					Dim sx As New SVSCounter
					sx.Monat = drw.ItemArray(0)
					sx.AnzahlSVNR = drw.ItemArray(1)
					SVSCount1m.Add(sx)
				Next
				'2. SVSDokumente count
				tdb = dbGHOST.getDS($"select format(dt,'yyyymm') as monat, sum(IIF(archived is null,0,1)) as anzahl,sum(IIF(archived is null,1,0)) as dokwait,sum(IIF(archived Is not null And Format(dt,'yyyymm')<>format(archived,'yyyymm'),1,0)) as notsamemonth from SVSDokumente where format(dt,'yyyymm')>=format(DATEADD('m',-{3},Now()),'yyyymm') group by format(dt,'yyyymm');")
				If Not tdb Is Nothing Then
					For Each drwDok As DataRow In tdb.Tables(0).Rows
						Dim tmonat As String = drwDok.ItemArray(0)
						Dim tsum As Integer = drwDok.ItemArray(1)
						Dim tarchiv As Integer = drwDok.ItemArray(2)
						Dim tnotsamemonth As Integer = drwDok.ItemArray(3)
						For Each t0 As SVSCounter In SVSCount1m
							If t0.Monat = tmonat Then
								' A month appears only if both queries return it, and each entry
								' is appended as month, SVNR count, then the three document
								' columns in query order.
								tsvscount = tsvscount & $";{t0.Monat},{t0.AnzahlSVNR},{tsum},{tarchiv},{tnotsamemonth}"
							End If
						Next
					Next
				End If
				' Every entry starts with a separator, so the first one is trimmed, for example
				' leaving "m1,a,b,c,d;m2,e,f,g,h" for two months.
				customer.SVSCount = tsvscount.TrimStart(";"c)
			End If

			' The returned status code selects the branch below, and the same client is reused for
			' any dump or log upload.
			upd_Status = ghostupdate.updateCheck(customer)
			doLogDbg("Antwortcode:" & upd_Status.Statuscode.ToString(), "", "Debug", False)

			Dim svscockpitrunning As Boolean = False
			tdb = dbGHOST.getDS($"select * from tasks where (fx like 'svs_cockpit_init%' or fx like 'svs_cockpit_teiltask%') and closedat Is NULL;")
			If Not tdb Is Nothing Then
				svscockpitrunning = True
				doLogDbg("Update wird bis zur Fertigstellung des SVS-Cockpittasks nicht durchgeführt.", "", "Debug", False)
			End If

			' The seconds are written as 00, so the stored last-contact time is truncated to the
			' minute.
			dbGHOST.saveSetting("hide_sys_Ghost_LastServerConnect", Format(Now, "yyyy-MM-dd HH:mm:00"))

			' Code -1 shuts the program down, 0 finishes, 1 goes straight on to the package
			' download, 2 and 3 upload logs, 4 and 5 apply a database script, and unknown codes
			' stop the task.
			Select Case upd_Status.Statuscode

				Case "-1"
					doLogErr("Keine gültige Ghost Lizenz!", "UPDATE", False, "Debug")
					setTaskStatus(TaskID, "FEHLER!", "Keine gültige Programmlizenz!", "stop", "")
					endGhost()
					Exit Sub
				Case "0"
					setTaskStatus(TaskID, "beendet", "Keine Aktualisierung verfügbar.", "success", "")
					Exit Sub
				Case "1"
				Case "2" To "3"
					writedl2file = True
				Case "4" To "5"
					Dim dbUpdateFile As String = upd_Status.Filename
					doLogDbg("Datenbankupdate erhalten " & dbUpdateFile & ".", "UPDATE", "Debug", False)
					Dim dbUpdateStr As String
					' Script files ending in .enc arrive AES-encrypted under the system key, and
					' all other scripts are plain UTF-8, both Base64-encoded in Check.
					If dbUpdateFile.EndsWith(".enc") Then
						dbUpdateStr = AESDecryptBytes(System.Convert.FromBase64String(upd_Status.Check), system_crypt_key)

					Else
						dbUpdateStr = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(upd_Status.Check))

					End If
					' The database version is re-read only after the script runs successfully, so
					' the reported version matches the database.
					If dbGHOST.execMultiSQL(dbUpdateStr) Then
						GhostLic.DBVersion = dbGHOST.getSetting("hide_sys_dbversion", "0", False, "s", "")
						customer.DBVersion = GhostLic.DBVersion
						doLogDbg("Datenbankupdate (" & GhostLic.DBVersion & ") erfolgreich eingespielt.", "UPDATE", "Debug", False)
						' A script that starts with "dump:" triggers a second updateCheck call
						' that carries the dump data in TList, with the message set to the
						' encrypted "DUMP".
						If dbUpdateStr.StartsWith("dump:") Then
							doLogDbg("DMP request received.", "UPDATE", "Debug", False)
							customer.Message = encrypt("DUMP")
							customer.TList = tob64s(dbGHOST.dumpdata)
							customer.TCount = ""
							ghostupdate.updateCheck(customer)
						End If
					End If

					setTaskStatus(TaskID, "beendet", "Datenbankupdate erhalten.", "success", "")
					' Status 5 also uploads the logs after the database script, while 4 does not.
					If upd_Status.Statuscode = 5 Then
						writedl2file = True
					End If
				Case "6"
					Dim dbAddInfo As String = upd_Status.Check
				Case Else
					doLogErr("Fehler beim Prüfen auf Aktualisierung.", "UPDATE", False, "Debug")
					setTaskStatus(TaskID, "läuft", "Fehler beim Prüfen auf neue Programmversion!", "stop", "")
					Exit Sub
			End Select
			'Zip verzeichnis log/ erstellen, Datei an Response anhängen
			If writedl2file Then
				Dim custnr As String = GhostLic.CustomerNumber.ToString
				Dim ts As String = Format(Now(), "yyyyMMddHHmm")
				' For customer 123 the name becomes "logs_123_" plus the minute timestamp plus
				' ".zip", and the same timestamp is sent as FileID.
				Dim zipfilename As String = "logs_" & custnr & "_" & ts & ".zip"
				strZipPath = getAppPath() & "\temp\" & zipfilename
				checkDir(strZipPath)
				Dim doctopath As Object = getAppPath() & "\log\Problembeschreibung.txt"
				' The note is written into the log folder before zipping, so it is included in the
				' archive.
				saveDoc("Angefordert von Support.", doctopath)
				Try
					zipdir(getAppPath() & "\log\", strZipPath, 7)
					Dim supdata As New VALNENEXGhostSupport.Supportdata
					Dim zData = System.IO.File.ReadAllBytes(strZipPath)
					supdata.zipb64 = Convert.ToBase64String(zData)
					supdata.CustID = custnr
					supdata.FileID = ts
					ghostupdate.transferLogs(supdata)
				Catch ex As Exception
					doLogErr(ex.Message, "Update", True, "Debug")
					If ex.InnerException IsNot Nothing Then
						doLogErr(ex.InnerException.ToString, "Update", True, "Debug")
					End If
				End Try
				delfile(strZipPath)
				ghostupdate.Close()
			End If

			' Database-update codes return here, so they never reach the program download.
			If (upd_Status.Statuscode = 4) Or (upd_Status.Statuscode = 5) Then       'DB Update - done before
				Return
			End If

			' Code 3 only uploads logs and finishes without downloading a package.
			If upd_Status.Statuscode = 3 Then
				setTaskStatus(TaskID, "beendet", "Keine Aktualisierung verfügbar.", "success", "")
				Return
			End If

			' With autoupdate off, an available update is only reported in the status and nothing
			' is downloaded.
			If Not sys_autoupdate Then
				setTaskStatus(TaskID, "beendet", "Eine Aktualisierung ist verfügbar! (Autoupdate ist deaktiviert)", "success", "")
				Return
			End If

			' While a cockpit task is open the check returns quietly, and the task keeps the
			' status it was given earlier.
			If svscockpitrunning Then
				Return
			End If
			Dim updateURL = "https://update.update-portal.example/?appid=" & My.Application.Info.ProductName & "&version=" & GhostLic.Version & "&lic=" & l & "&chk=" & upd_Status.Check.ToString() & "&dbver=" & GhostLic.DBVersion & "&aspext=" & getASPExt()
			Dim bCheck As Object = checkDir(getAppPath() & "\Setup\update\")
			Dim ucheck As Object = checkDir(getAppPath() & "\Setup\download\")
			doLogDbg("Aktualisierung wird heruntergeladen...", "UPDATE", "Debug", False)
			setTaskStatus(TaskID, "läuft", "Download läuft...", "run", "")
			Dim dlfile = upd_Status.Filename
			doLogDbg("UPDFile: " & dlfile, "UPDATE", "Debug", False)
			' An older file with the same name is deleted first, so a failed download cannot leave
			' a previous package in place.
			If fileexists(getAppPath() & "\Setup\download\" & dlfile) Then
				delfile(getAppPath() & "\Setup\download\" & dlfile)
			End If
			Dim upddl As Boolean = NETConn.getURL(updateURL, "", "", getAppPath() & "\Setup\download\" & dlfile, "", "")
			If upddl = False Then
				doLogErr("Fehler beim Herunterladen des Updatepakets!", "UPDATE", False, "Debug")
				setTaskStatus(TaskID, "läuft", "Fehler beim Herunterladen des Updatepakets!", "stop", "")
				NETConn = Nothing
				Exit Sub
				'Updatedownload hat nicht funktioniert - log
			End If
			' The server's attachment name, with the "customer number#" prefix removed, is
			' compared to the name from the service. A mismatch is only logged, and the service's
			' file name is still used.
			Dim vRequestedUpdfname As Object = NETConn.getAttachment().Replace(GhostLic.CustomerNumber.ToString & "#", "")
			If vRequestedUpdfname <> dlfile Then
				doLogDbg("UPDFile unterschiedlich! SOAP: " & dlfile & " -> Response: " & vRequestedUpdfname, "UPDATE", "Debug", False)
			End If
			' Previous contents of the update folder are cleared before unpacking.
			If Dir(getAppPath() & "\Setup\update\", FileAttribute.Normal) <> "" Then
				emptyDir(getAppPath() & "\Setup\update")
			End If
			Dim zipfile As String = getAppPath() & "\Setup\download\" & dlfile
			Dim uzpath As String = getAppPath() & "\Setup\"
			Dim unzipresult As Object = unzip(zipfile, uzpath, False, "", Nothing, "")
			' A result of 0 means unpacking failed, and the update service is not started.
			If unzipresult = 0 Then
				doLogErr("Fehler beim Entpacken des Updatepakets!", "UnZIP", False, "Debug")
				setTaskStatus(TaskID, "läuft", "Fehler beim Herunterladen des Updatepakets!", "stop", "")
				Exit Sub
			End If
			setTaskStatus(TaskID, "beendet", "Updatepaket heruntergeladen.", "success", "")
			doLogDbg("Aktualisierung erfolgreich heruntergeladen. Das Update wird nun gestartet.", "UPDATE", "Debug", False)
			startUpdateSvc()
		Catch ex As Exception
			doLogErr("Exception:" & ex.Message, "", False, "Debug")
			If Not (IsNothing(ex.InnerException)) Then doLogErr("iException:" & ex.InnerException.Message, "", False, "Debug")
			setTaskStatus(TaskID, "beendet", "Updateserver nicht erreichbar!", "stop", "")
			If strZipPath <> String.Empty Then
				delfile(strZipPath)
			End If
			NETConn = Nothing
			' This sets the next start 15 minutes from now, for example 10:15 when it fails at
			' 10:00, and raises the restart count by one.
			taskSetNewStartzeit(TaskID, 15, 0)
			Exit Sub
		Finally
			' This runs on every exit path, including the early returns, so the service client is
			' always aborted.
			If ghostupdate IsNot Nothing Then
				ghostupdate.Abort()
			End If
		End Try
		NETConn = Nothing

	End Sub

	Function getFirmenNr(ByVal FaStNr As String, Optional ByVal p90 As Boolean = False) As Long
		Dim tres As DataSet
		' The number is split as characters 1-2, 3-5 and the last four, so "123456789" becomes "12
		' 345/6789".
		Dim frm As String = Left(FaStNr, 2) & " " & Mid(FaStNr, 3, 3) & "/" & Right(FaStNr, 4)
		getFirmenNr = -1
		Dim p90addsql As String = ""
		If p90 Then
			' With p90 set, only rows whose p90 value starts with J can match.
			p90addsql = " and p90 like 'J%'"
		End If
		tres = dbGHOST.getDS("select firma from vollmachtsspiegel where(fastnr='" & Replace(frm, "'", "''") & "'" & p90addsql & ");")
		' Without a DataSet the result stays -1. Otherwise the firm comes from the first column of
		' the first row.
		If Not (tres Is Nothing) Then
			'firstrow, firstcolumn
			getFirmenNr = tres.Tables(0).Rows(0).ItemArray(0)
		End If

	End Function


End Module

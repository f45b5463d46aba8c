' Files a FinanzOnline transfer request that moves a credit from a client's tax account to the
' firm's own tax account, and provides lookups on the vollmachtsspiegel table of authorisations.
' Uebertragungsantrag first checks the staff member through the ntcs_login session. It then reads
' the firm and money authority from vollmachtsspiegel, logs in to FinanzOnline and posts a
' two-step form. On success it renders the confirmation page to a PDF, which it files through
' ntcs_createDokument or, failing that, sends by mail. The instance fields TaskID and finon_firma
' carry state between calls: every status update is keyed on TaskID, and isZustVM2 and dokidexists
' read the finon_firma set by an earlier step.
Imports mx.DllFX
Imports System.Web
Imports BMDWS
Imports HtmlAgilityPack
Imports System.Data.OleDb

Partial Public Class FinOn
    Private Const finon_base_url As String = "https://finanzonline.bmf.gv.at/"
    ''' <summary>
    ''' Key for every updateTaskError and setTaskStatus call, so it must be set before
    ''' Uebertragungsantrag runs.
    ''' </summary>
    Public TaskID As String

    Private Const finon_page_uebertragungsantrag As String = "fon/p/ueb/ueb.do?reqkey=@reqkey@"

    Public finon_reqkey, finon_postdataAdd As String

    Public p90, zustell, geld As Object
    Public finon_firma As String


    ''' <summary>
    ''' Filled by getFinOnErrorsDIV; after the second post its exact text decides whether the
    ''' request counts as filed.
    ''' </summary>
    Private FinOnErrorMessage As String


    ''' <summary>
    ''' Returns True only when the portal confirms the request and the PDF is either filed as a
    ''' document or mailed. Each failure branch updates the task error, sets a stop status and
    ''' returns False. Once finon_login has succeeded, every failure branch also calls finon_logout.
    ''' ubetrag is posted as text exactly as given.
    ''' </summary>
    Public Function Uebertragungsantrag(ubetrag As String, FAStNrMan As String) As Boolean
        If ntcs_login() Then
            If getMitarbeiter(FAStNrMan, zu_uebertragungsantrag_zu_mitarb_bereich, False) = False Then
                updateTaskError(TaskID, TaskErrors.ErrorOther, "NTCS Mitarbeiter nicht gefunden!")
                setTaskStatus(TaskID, "ERROR!", "NTCS Mitarbeiter nicht gefunden!", "stop", "")
                doLogErr("NTCS Mitarbeiter nicht gefunden!", "", False, "Debug")
                ntcs_logout()
                Return False
            End If
            ntcs_logout()
        Else
            updateTaskError(TaskID, TaskErrors.ErrorOther, "NTCS Login nicht möglich!")
            setTaskStatus(TaskID, "ERROR!", "NTCS Login nicht möglich!", "stop", "")
            doLogErr("NTCS Login nicht möglich!", "", False, "Debug")
            Return False
        End If

        ' Turns the raw tax number into the stored "NN NNN/NNNN" form, e.g. "031234567" gives "03
        ' 123/4567" (Left 2, Mid 3..5, Right 4).
        Dim FAStNrManX = Left(FAStNrMan, 2) + " " + Mid(FAStNrMan, 3, 3) + "/" + Right(FAStNrMan, 4)

        ' Only rows whose p90 column starts with J qualify; the first returned row supplies the
        ' firm and the money-authority flag.
        Dim ds = dbGHOST.getDS("SELECT firma,geld from vollmachtsspiegel where fastnr like '" & FAStNrManX.Replace("'", "''") & "' and p90 like 'J%';")
        Dim hatGeldvollmacht As Boolean
        If Not ds Is Nothing Then

            ' Stored on the instance rather than locally, because isZustVM2, dokidexists, the
            ' debug file names and the texts below read it.
            finon_firma = ds.Tables(0).Rows(0)("firma") 'Firma für FinanOnline , steht in der tabelle Var_finonuserT/name
            hatGeldvollmacht = getVMJN(ds.Tables(0).Rows(0)("geld"))

        Else

            updateTaskError(TaskID, TaskErrors.ErrorOther, "FinOn Zugangsdaten konnten nicht ermittelt werden.")
            setTaskStatus(TaskID, "FEHLER!", "FinOn Zugangsdaten konnten nicht ermittelt werden.", "stop", "")
            doLogErr("Firma zur Steuernummer {" & hideLast(FAStNrMan, 3) & "} nicht ermittelbar.", "", False, "Debug")
            Return False
        End If

        Dim FAStNrZuX = ""
        ' Without money authority no transfer is attempted; a task asking for the authority
        ' settings to be revised is created instead, and the method returns False whether or not
        ' that login succeeds.
        If Not hatGeldvollmacht Then
            doLogErr("Keine Geldvollmacht für " & hideLast(FAStNrMan, 3) & " vorhanden!", "", False, "Debug")
            updateTaskError(TaskID, TaskErrors.ErrorOther, "")
            If ntcs_login() Then
                SOAP_NTCS.ntcs_createAufgabe("Die in FinanzOnline hinterlegte Vollmacht der eigenen Firma " + finon_firma + " um Mandant " + FAStNrManX + " ermöglicht keine Übertragung des Guthabens innerhalb der Finanzverwaltung auf das Abgabenkonto der Kanzlei. Bitte veranlassen Sie die Überarbeitung der Einstellungen der Vollmacht in FinanzOnline", zu_databox_BEN_aufgabe_kategorienr, 2, zu_databox_BEN_aufgabe_erinnerungtage, "GR", 1, 500, "", zu_databox_BEN_dokkat, "", "", False)
                ntcs_logout()
            End If
            setTaskStatus(TaskID, "ERROR!", "NTCS Login nicht möglich!", "stop", "")
            Return False
        Else
            ' The target of the transfer is the tax number of the firm found above, not a value
            ' passed in.
            FAStNrZuX = getFAStNrfromFirma(finon_firma)
        End If

        If IsNothing(FAStNrZuX) Then
            doLogErr("Keine FAStNr zu Firma " & finon_firma & " gefunden!", "", False, "Debug")
            updateTaskError(TaskID, TaskErrors.ErrorOther, "")
            setTaskStatus(TaskID, "ERROR!", "Keine FAStNr zu Firma " & finon_firma & " gefunden!", "stop", "")
            Return False
        End If

        ' getFinOnLogin runs before finon_login; a False from it ends the method with no status
        ' update here.
        If Not getFinOnLogin() Then Return False
        setTaskStatus(TaskID, "läuft", "Prüfe FinOn Login...", "run", "")

        If Not finon_login() Then

            setTaskStatus(TaskID, "FEHLER!", "FinOn Übertragungsantrag Fehler.", "stop", "")
            Return False
        End If

        setTaskStatus(TaskID, "läuft", "Ausführen Antrag Schritt 1/2...", "run", "")

        Dim postdata = "stnrVon=" + FAStNrMan.Trim + "&stnrZu=" + FAStNrZuX.Trim + "&artUeb=1&submit=Weiter"

        Dim url As String = finon_base_url & finon_page_uebertragungsantrag.Replace("@reqkey@", finon_reqkey)
        If Not inet.getURL(url, "", "", "", postdata + finon_postdataAdd, "") Then
            doLogErr("Fehler bei Seitenaufruf!", "", False, "Debug")
            updateTaskError(TaskID, TaskErrors.ErrorFinOn, "Fehler bei Seitenaufruf.")
            If sys_debug_html Then saveDoc(inet.httpResponse, getAppPath() & "\log\finon_uebertrantrag_err1_" & finon_firma & ".htm")
            finon_logout()
            setTaskStatus(TaskID, "FEHLER!", "Fehler bei Seitenaufruf!", "stop", "")
            Return False
        End If


        ' Parses the form named "command" out of the step-1 response into a field array whose slot
        ' 1 holds the form action; Nothing means the page did not contain that form.
        Dim reqUebschritt1 = inet.getFormFields(inet.httpResponse, "command", "")
        If IsNothing(reqUebschritt1) Then
            If sys_debug_html Then saveDoc(inet.httpResponse, getAppPath() & "\log\finon_uebertrantrag_err2_" & finon_firma & ".htm")
            doLogErr("Formular nicht gefunden!", "", False, "Debug")
            updateTaskError(TaskID, TaskErrors.ErrorFinOn, "Formular nicht gefunden.")
            setTaskStatus(TaskID, "FEHLER!", "Fehler bei Seiteninhalt!", "stop", "")
            finon_logout()
            Return False
        End If
        setTaskStatus(TaskID, "läuft", "Ausführen Antrag Schritt 2/2...", "run", "")


        ' The amount enters only in step 2, as the betragUeb field of the returned form.
        inet.setArrField(reqUebschritt1, "betragUeb", ubetrag, "")

        ' Builds the step-2 URL from the action with its first character dropped, removes doubled
        ' slashes and turns "&amp;" back into "&".
        url = remdblslash(finon_base_url & Mid(reqUebschritt1(1), 2)).Replace("&amp;", "&")

        reqUebschritt1(1) = "" 'ACTION
        postdata = inet.makeURLString(reqUebschritt1, True)


        If Not inet.getURL(url, "", "", "", postdata, "") Then
            doLogErr("Fehler bei Seitenaufruf!", "", False, "Debug")
            updateTaskError(TaskID, TaskErrors.ErrorFinOn, "Fehler bei Seitenaufruf.")
            If sys_debug_html Then saveDoc(inet.httpResponse, getAppPath() & "\log\finon_uebertrantrag_err3_" & finon_firma & ".htm")
            finon_logout()
            setTaskStatus(TaskID, "FEHLER!", "Fehler bei Seitenaufruf!", "stop", "")
            Return False
        End If

        getFinOnErrorsDIV(False)

        Dim fastnrzu = Left(FAStNrZuX, 2) + " " + Mid(FAStNrZuX, 3, 3) + "/" + Right(FAStNrZuX, 4)

        If FinOnErrorMessage = "Der Antrag wurde eingebracht." Then
            ' cleanSCRIPT is applied before the page is turned into HTML for the PDF.
            Dim doc As String = cleanSCRIPT(inet.httpResponse)

            ' The file name uses the unformatted client number and today's date; the title uses
            ' the formatted number.
            Dim pdffilena = "Übertragungsantrag " & Format(Date.Today, "dd.MM.yyyy") & " (Steuernummer " & FAStNrMan & ").pdf"
            Dim tmp As String = getAppPath() & "\temp\"

            Dim pdfx = New PDF
            Dim ptitle = "Übertragungsantrag aus FinanzOnline per " & Format(Date.Today, "dd.MM.yyyy") & " (Steuernummer " & FAStNrManX & ")"

            Dim zdirx As String = getAppPath() & "\Vorlagen\fon.zip"
            ' Unpacks the template archive into the temp folder ahead of the PDF conversion; the
            ' failure branch clears temp\fon.
            unzip(zdirx, tmp, True, "", Nothing, "")


            pdfx.setTitleSubject(ptitle)


            Dim pathpdf = tmp & pdffilena
            Dim tmp1 = tmp & "finon_ueantrg_tmp.htm"
            Dim txt1 = "<div id=""fon-pok"" Class=""alert alert-danger"" role=""alert""><strong>Der Antrag auf Überrechnung des oben ausgewiesenen Geldbetrages wurde von VALNENEXGhost erfolgreich an FinanzOnline übermittelt. Bitte beachten Sie, dass Buchungen der Finanzverwaltung jederzeit auf dem Abgabenkonto Ihres Mandanten erfolgen können, sodass der zu überrechnende Betrag nicht mehr (zur Gänze) für die erfolgreich beantragte Übertragung innerhalb der Finanzverwaltung auf das Abgabenkonto Ihrer Kanzlei zur Verfügung steht, wenn der Antrag bearbeitet wird! Ist die valutarisch korrekte Verrechnung einer Abgabe Ihrer Kanzlei mit dem zu übertragenden Betrag erwünscht bzw. vorgesehen, so ist die Sicherstellung der Durchführung der Übertragung auf das Abgabenkonto Ihrer Kanzlei durch gesondert durchzuführende Maßnahmen sicher zu stellen, etwa Rücksprache mit der Abgabensicherung des Finanzamtes.<br><br>Die Übertragung des oben ausgewiesenen Betrages auf das Abgabenkonto Ihrer Kanzlei erfolgt in einem Saldo-Betrag und wird gegebenenfalls auf die älteste Verbindlichkeit angerechnet. Eine Verrechnungsweisung des übertragenen Betrages ist aus technischen Gründen von Seiten FinanzOnline derzeit nicht möglich!</strong></div>"

            ' Rewrites "/fon/" to "fon/", so these paths no longer start at the root but are read
            ' relative to the document's folder.
            Dim doc2 = doc.Replace("/fon/", "fon/")

            ' Den Text aus Doc2 nur teilweise modifizieren
            Dim insertPoint As Integer = doc2.IndexOf("ster Antrag")
            ' The notice goes right after the first "</div>" that follows the "ster Antrag" text;
            ' if that text is missing or at index 0, the page is left as it is.
            If insertPoint > 0 Then
                ' Den Index der nächsten Grenze finden (z.B. das Ende des Div-Tags oder ein bestimmter HTML-Tag)
                Dim endIndex As Integer = doc2.IndexOf("</div>", insertPoint) + 6 ' +6, um das </div> einzuschließen
                doc2 = doc2.Substring(0, endIndex) + txt1 + doc2.Substring(endIndex)
            End If

            saveDoc(doc2, tmp1)
            ' The HTML is written to a fixed temp name, converted, and then deleted; FinanzOnline
            ' is logged out before the document is filed.
            pdfx.ConvertHtmlFileToFile(tmp1, pathpdf)
            finon_logout()
            delfile(tmp1)

            If ntcs_login() Then
                ' The current year is parsed to an integer, with 0 as the fallback, and is passed
                ' as the document year.
                Dim jahr = getInt(Format(Date.Today, "yyyy"), 0)
                Dim dokok = ntcs_createDokument(ptitle, tmp & pdffilena, zu_uebertragungsantrag_dokument_dokkat, jahr, Postkennzeichen.Postausgang, zu_uebertragungsantrag_dokument_versandartnummer, False, "")
                ntcs_logout()
                ' If ntcs_createDokument returns False, control also falls through to the mail
                ' path below, not only when login fails.
                If dokok Then

                    updateTaskError(TaskID, TaskErrors.ErrorNone, FinOnErrorMessage)
                    setTaskStatus(TaskID, "beendet", "FinOn Übertragungsantrag erfolgreich eingebracht.", "success", "")
                    delfile(tmp & pdffilena)
                    Return True

                End If
            Else
                doLogErr("Fehler bei NTCS Login, Rückfall auf eMailzustellung.", "", False, "Debug")
            End If
            Dim mailbodytxt = "VALNENEXGhost wurde mit der Durchführung der Übertragung des Betrages von € " & ubetrag & " von " & FAStNrManX & " auf das Abgabenkonto der Kanzlei mit der Steuernummer " & fastnrzu & " beauftragt. Die Meldung der Durchführung aus FinanzOnline finden Sie unmittelbar nach deren Durchführung im Archiv des Kunden."

            'KEin NTCS --


            Dim stnremailx = getStNreMail(FAStNrMan)
            ' A client address from getStNreMail takes priority; an empty result falls back to the
            ' firm's address from getFirmaEMailStr.
            If stnremailx = "" Then
                stnremailx = getFirmaEMailStr(zu_databox_rueckfall_email, finon_firma)
            End If

            sendMail(stnremailx, ptitle, "Der Übertragungsantrag von " + FAStNrManX + " zu " + fastnrzu + "  über € " + ubetrag + " wurde erfolgreich eingebracht!", tmp & pdffilena, False, "", False)

            ' The mail path also ends with a success status, with the mail body text stored as the
            ' task message.
            updateTaskError(TaskID, TaskErrors.ErrorNone, mailbodytxt)
            setTaskStatus(TaskID, "beendet", "FinOn Übertragungsantrag erfolgreich eingebracht.", "success", "")
            delfile(tmp & pdffilena)
            Return True

        Else

            ' Runs cleanupOldFiles over the temp\fon folder before the failure is reported.
            CUSDF.cleanupOldFiles(0, getAppPath() & "\temp\fon\", "", True, "", True)


            doLogErr("Antrag wurde nicht erfolgreich eingebacht!", "", False, "Debug")
            updateTaskError(TaskID, TaskErrors.ErrorFinOn, FinOnErrorMessage)
            If sys_debug_html Then saveDoc(inet.httpResponse, getAppPath() & "\log\finon_uebertrantrag_err4_" & finon_firma & ".htm")
            finon_logout()
            setTaskStatus(TaskID, "FEHLER!", "Antrag wurde NICHT erfolgreich eingebracht!", "stop", "")
            Return False
        End If

    End Function
    ''' <summary>
    ''' Reads the zustell column for all rows of the formatted tax number. A Yes on a row of
    ''' finon_firma gives -1 and stops reading, a Yes only on another firm's rows gives 1, and no
    ''' Yes or no rows gives 0. finon_firma must already be set, e.g. by Uebertragungsantrag.
    ''' </summary>
    Public Function isZustVM2(FaStNr As String) As Integer
        ' 1 - d.h. Vollmacht vorhanden für andere Firma
        ' -1 - d.h. Vollmacht für im Kopfbogen ausgewiesen eigene Firma vorhanden
        ' 0 - d.h. Vollmacht nicht vorhanden, für keine Firma
        Dim vmid = "zustell"

        Dim isvolmacht = False
        Dim isvolmacht2 = False

        Dim FAStNrManX = Left(FaStNr, 2) + " " + Mid(FaStNr, 3, 3) + "/" + Right(FaStNr, 4)

        Dim query = ""
        query = String.Format("select firma,{0} from vollmachtsspiegel where(fastnr=?);", vmid)

        Using connection As New OleDbConnection(dbGHOST.connectionString)
            connection.Open()
            Using command As New OleDbCommand(query, connection)
                command.Parameters.AddWithValue("?", FAStNrManX)
                Using reader As OleDbDataReader = command.ExecuteReader()

                    While reader.Read()
                        If reader.Item("firma") = finon_firma Then
                            isvolmacht = getVMJN(reader.Item(vmid))
                            If isvolmacht Then Exit While 'уже нашли VM для сопр компании , больше ничего не надо
                        Else
                            If isvolmacht2 = False Then isvolmacht2 = getVMJN(reader.Item(vmid))
                        End If


                    End While

                End Using
            End Using
        End Using
        Dim isvolmacht_auftraggeber As Integer
        If isvolmacht Then
            isvolmacht_auftraggeber = -1
        Else
            If isvolmacht2 Then
                isvolmacht_auftraggeber = 1
            Else
                isvolmacht_auftraggeber = 0
            End If

        End If
        Return isvolmacht_auftraggeber
    End Function

    ''' <summary>
    ''' Returns True when ergaenzungsersuchen has a row with this dokid for the current firm; a
    ''' Nothing dokid is searched as an empty string. finon_firma must hold a numeric string, since
    ''' CLng throws on anything else.
    ''' </summary>
    Public Function dokidexists(dokid As String)
        dokidexists = False

        Dim query = "select id from ergaenzungsersuchen where(dokid=? and firma=?);"

        Using connection As New OleDbConnection(dbGHOST.connectionString)
            connection.Open()
            Using command As New OleDbCommand(query, connection)
                command.Parameters.AddWithValue("?", If(dokid, ""))
                command.Parameters.AddWithValue("?", CLng(finon_firma))
                Using reader As OleDbDataReader = command.ExecuteReader()

                    If reader.Read Then
                        dokidexists = True
                    End If

                End Using
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Yes/No test for authority columns: DBNull and blank give False, and after trimming only a
    ''' leading upper-case "J" gives True, so " Ja" is True while "j" and "N" are False.
    ''' </summary>
    Public Function getVMJN(vmx) As Boolean
        If Convert.IsDBNull(vmx) Then Return False
        Dim vm As String
        vm = Trim(vmx)
        If vm = "" Then Return False
        If vm.StartsWith("J") Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Compares the named column across all rows of the tax number. The Boolean from getVMJN is
    ''' stored as an Integer, True as -1 and False as 0, so all rows Yes give -1 and all No (or no
    ''' rows) give 0. A mix stops at the first change and gives 1: e.g. J then N gives -1, then 0
    ''' differs from -1, so the result is 1.
    ''' </summary>
    Public Function isFinOnVM(FaStNr As String, vmid As String) As Integer
        ' 1 - d.h. Vollmacht vorhanden für andere Firma
        ' -1 - d.h. Vollmacht für im Kopfbogen ausgewiesen eigene Firma vorhanden
        ' 0 - d.h. Vollmacht nicht vorhanden, für keine Firma

        Dim isVM As Integer = 0
        ' The value 2 marks "no previous row", since the real flags are only -1 or 0.
        Dim isVM_flag As Integer = 2
        Dim isVM_pre_flag As Integer = 2
        Dim FAStNrX = Left(FaStNr, 2) + " " + Mid(FaStNr, 3, 3) + "/" + Right(FaStNr, 4)

        Dim query = "select * from vollmachtsspiegel where(fastnr=?);"

        Using connection As New OleDbConnection(dbGHOST.connectionString)
            connection.Open()
            Using command As New OleDbCommand(query, connection)
                command.Parameters.AddWithValue("?", FAStNrX)
                Using reader As OleDbDataReader = command.ExecuteReader()

                    While reader.Read()
                        isVM_flag = getVMJN(reader.Item(vmid))
                        isVM = isVM_flag
                        If isVM_pre_flag < 2 And Not isVM_pre_flag = isVM_flag Then
                            isVM = 1
                            Exit While
                        End If
                        isVM_pre_flag = isVM_flag

                    End While

                End Using
            End Using
        End Using
        Return isVM
    End Function

    ''' <summary>
    ''' Same check as isFinOnVM on the zustell column, comparing rows among themselves without
    ''' looking at finon_firma.
    ''' </summary>
    Public Function isZustVM(FaStNr As String) As Integer
        Return isFinOnVM(FaStNr, "zustell")
    End Function
    ''' <summary>
    ''' Reads the number after a leading "J" up to the first space: "j12 x" becomes "J12 X", the
    ''' space is at 4, and Mid(2,2) gives 12. With no space only one character is read, so "J5"
    ''' gives 5 and "J12" gives 1. A lone "J", "J " or a non-number gives 0, and negatives are
    ''' raised to 0.
    ''' </summary>
    Public Function getZustellAdrID(zustell As String) As Integer
        Try

            getZustellAdrID = 0
            Dim tmp As String
            tmp = Trim(zustell.ToUpper)
            If tmp = "" Then Return 0
            If tmp.StartsWith("J") Then
                Dim n As Integer = InStr(tmp, " ")
                If n < 1 Then
                    n = 3
                End If
                Dim nr As Integer = getInt(Mid(tmp, 2, (n - 2)), 0)
                If nr < 0 Then nr = 0
                Return nr
            Else
                Return 0
            End If

        Catch ex As Exception
            doLogErr("Exception:" + ex.Message, "", False, "Debug")

            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Finds the name column for a raw tax number, trying an exact match on the formatted form
    ''' first and then a prefix match with LIKE; the first row read wins. Errors are logged and give
    ''' "".
    ''' </summary>
    Public Function getVMSFASTNRName(fastnr As String) As String
        ' Return VM Mand Name
        Dim vmname = ""
        Try

            Dim FaStNrMan = Mid(fastnr, 1, 2) + " " + Mid(fastnr, 3, 3) + "/" + Mid(fastnr, 6, 4)
            Dim query = "select vname from vollmachtsspiegel where(fastnr=?);"
            Using connection As New OleDbConnection(dbGHOST.connectionString)
                connection.Open()
                Using command As New OleDbCommand(query, connection)
                    command.Parameters.AddWithValue("?", FaStNrMan)
                    Using reader As OleDbDataReader = command.ExecuteReader()

                        If reader.Read Then
                            vmname = n2s(reader.Item("vname"))
                        Else
                            query = "select vname,fastnr from vollmachtsspiegel where(fastnr like ?);"
                            Using command2 As New OleDbCommand(query, connection)
                                command2.Parameters.AddWithValue("?", FaStNrMan & "%")
                                Using reader2 As OleDbDataReader = command2.ExecuteReader()
                                    If reader2.Read Then
                                        vmname = n2s(reader2.Item("vname"))
                                    End If
                                End Using
                            End Using
                        End If

                    End Using
                End Using
            End Using
        Catch ex As Exception
            doLogErr("Exception:" + ex.Message, "", False, "Debug")
        End Try
        Return vmname
    End Function
    ''' <summary>
    ''' Same exact-then-prefix lookup as getVMSFASTNRName, but also returns the dst column. The
    ''' result always has the keys "name" and "dst", with "" for values not found or after a logged
    ''' error.
    ''' </summary>
    Public Function getVMSFASTNRNameDST(fastnr As String) As Dictionary(Of String, String)
        Dim vmname = ""
        Dim vmdst = ""

        Try
            Dim FaStNrMan = Mid(fastnr, 1, 2) + " " + Mid(fastnr, 3, 3) + "/" + Mid(fastnr, 6, 4)
            Dim query = "select dst,vname from vollmachtsspiegel where(fastnr=?);"
            Using connection As New OleDbConnection(dbGHOST.connectionString)
                connection.Open()

                Using command As New OleDbCommand(query, connection)
                    command.Parameters.AddWithValue("?", FaStNrMan)
                    Using reader As OleDbDataReader = command.ExecuteReader()

                        If reader.Read Then
                            vmname = n2s(reader.Item("vname"))
                            vmdst = n2s(reader.Item("dst"))
                        Else
                            query = "select vname,fastnr,dst from vollmachtsspiegel where(fastnr like ?);"
                            Using command2 As New OleDbCommand(query, connection)
                                command2.Parameters.AddWithValue("?", FaStNrMan & "%")
                                Using reader2 As OleDbDataReader = command2.ExecuteReader()
                                    If reader2.Read Then
                                        vmname = n2s(reader2.Item("vname"))
                                        vmdst = n2s(reader2.Item("dst"))
                                    End If
                                End Using
                            End Using
                        End If

                    End Using
                End Using
            End Using

        Catch ex As Exception
            doLogErr("Exception:" + ex.Message, "", False, "Debug")
        End Try
        Return New Dictionary(Of String, String) From {
            {"name", vmname},
            {"dst", vmdst}
        }
    End Function
    ''' <summary>
    ''' Maps a notice type code to its German title; any other code returns def unchanged.
    ''' </summary>
    Public Function xlateBescheidTyp2txt(typ, def)

        Select Case typ
            Case "U70"
                Return "Nachweis über die Erfassung als Unternehmer"
            Case "VERF34"
                Return "Unbedenklichkeitsbescheinigung"
            Case "FBBEST"
                Return "Bestätigung über den Bezug der Familienbeihilfe"
            Case Else
                Return def
        End Select

    End Function

    'kompatibelmachen mit neuer Datenbankstruktur
    Public Function getDBXArt(art) As String
        ' The two arrays are matched by index, so "Bescheid" maps to "B" and "Mitteilung" to "M";
        ' matching is exact and case-sensitive, and anything else gives "?".
        Dim arten_txt = Split("Bescheid,Mitteilung", ",")
        Dim arten = Split("B,M", ",")
        Dim n As Integer = Array.IndexOf(arten_txt, art)
        If n > -1 Then
            Return arten(n)
        End If
        Return "?"
    End Function


End Class

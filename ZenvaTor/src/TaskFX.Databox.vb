' Runs the FinOnline databox retrieval for every company whose login values come from the NTCS
' SOAP service, and separately starts an edicts run for a task. The SOAP session is opened only to
' fetch the online values and is closed before any company is processed. One FinOn object is
' reused for all companies, with its credentials overwritten each pass. Per-company results are
' joined into the task's output value, and the task is stopped if no company got past the
' credential check.
Partial Module TaskFX

    ''' <summary>
    ''' StartFinOndatabox
    ''' </summary>
    ''' <param name="TaskID">BigInt</param>
    ''' <param name="ZRab">Optional String = ""</param>
    ''' <param name="ZRbis">Optional String = ""</param>
    ''' <param name="quelle">Optional String = ""</param>
    ''' <returns>Boolean</returns>
    Public Function start_FinOn_Databox(ByVal TaskID As String, Optional ByVal ZRab As String = "", Optional ByVal ZRbis As String = "", Optional ByVal quelle As String = "") As Boolean
        ' Holds only the result of the last company processed, which becomes the return value;
        ' stays False if no company ran.
        Dim do_Databox_WS As Boolean
        Dim Firma As Integer
        Dim FinOn As FinOn = Nothing
        FinOn = New FinOn
        FinOn.TaskID = TaskID
        ' Stays 0 until the last company in the list is reached, where it is set to -1.
        FinOn.islastlogin = 0
        FinOn.ZRab = ZRab
        FinOn.ZRbis = ZRbis

        Dim WSchk As Boolean = False
        Dim ausgabe As String = ""

        '####################################################
        ' FinOnline Datacontainer
        '#####################################################
        ' Erstelle Objekt
        FinOn.inet = New Internet
        ' Login
        Dim getFinonLogin As BMDNTCSSOAP.TBMDGhostOnlineValuesObj()

        If SOAP_NTCS.ntcs_login Then

            getFinonLogin = DirectCast(SOAP_NTCS.ntcs_getOnlineValues(), BMDNTCSSOAP.TBMDGhostOnlineValuesObj())

            ' Logging out right after the fetch means no SOAP session stays open during the
            ' databox calls.
            SOAP_NTCS.ntcs_logout()

            If IsNothing(getFinonLogin) = False Then
                For Firma = 0 To getFinonLogin.Length - 1
                    doLogDbg("Firma (" & CStr(Firma + 1) & "):" & CStr(getFinonLogin(Firma).FirmenNr))

                    ' Firmenzugangsdaten setzen
                    FinOn.finon_firma = getFinonLogin(Firma).FirmenNr.ToString
                    Dim autologin As Boolean = False
                    ' For any source other than "soap" an automatic login is tried first; if it
                    ' succeeds, the decrypted SOAP credentials below are not loaded.
                    If quelle <> "soap" Then autologin = FinOn.getFinOnLoginAuto

                    If quelle = "soap" Or autologin = False Then
                        FinOn.finon_Teilnehmer = bmdecrypt(getFinonLogin(Firma).FinOnlineTeilnehmer)
                        FinOn.finon_Benutzer = bmdecrypt(getFinonLogin(Firma).FinOnlineBenutzer)
                        FinOn.finon_PIN = bmdecrypt(getFinonLogin(Firma).FinOnlinePin)
                        FinOn.finon_Benutzer_ws = bmdecrypt(getFinonLogin(Firma).FinOnlineBenutzerWS)
                        FinOn.finon_PIN_ws = bmdecrypt(getFinonLogin(Firma).FinOnlinePinWS)
                    End If

                    ' Wenn der FinOn Webservice nicht konfiguriert ist
                    ' dann checken ob der laufende FinOn Login noch OK ist
                    ' ACHTUNG: Wenn FinOn einmal falsch gelaufen ist, wird der weitere Tasklauf automatisch gestoppt!!!
                    If finon_Webservice = False Or Trim(FinOn.finon_Benutzer_ws) = "" Then
                        ' A non-empty result describes why the PIN is invalid; the company is then
                        ' logged, recorded as a task error and skipped without setting WSchk.
                        Dim PWchk As String = FinOn.isValidFinOnPW(FinOn.finon_PIN)
                        If PWchk <> "" Then
                            Dim ErrStr As String = "Ungültiges Passwort bei Firma {" + CStr(getFinonLogin(Firma).FirmenNr) + "} (" + PWchk + ")"
                            updateTaskError(TaskID, TaskErrors.ErrorFinOnLoginMissing, ErrStr)
                            doLogErr(ErrStr)
                            Continue For
                        End If
                    End If

                    ' If the last company is skipped by the password check above, islastlogin
                    ' stays 0.
                    If Firma = getFinonLogin.Length - 1 Then
                        FinOn.islastlogin = -1
                    End If

                    ' Becomes True once any company passes the checks; if it is still False at the
                    ' end, the task is stopped.
                    WSchk = True

                    ' Webservice
                    If finon_Webservice = True Then

                        ' Webservice, aber kein Zugang eingegeben
                        If Trim(FinOn.finon_Benutzer_ws) = "" Then
                            doLogDbg("Fehlende Zugangsdaten für FinOn Webservice! Rückfall auf Standardabfrageart.")

                            ' Falls back to the standard query when the webservice has no user
                            ' configured.
                            do_Databox_WS = FinOn.finon_Databox()
                        Else
                            do_Databox_WS = FinOn.finon_Databox_WS(False)
                        End If

                    Else
                        do_Databox_WS = FinOn.finon_Databox()
                    End If

                    If do_Databox_WS = True Then
                        ' Each entry adds a leading comma, e.g. company 12 with 3 entries and a
                        ' failing company 15 give ",12:3,15:Fehler".
                        ausgabe &= "," & FinOn.finon_firma.ToString & ":" & FinOn.DataboxCnt.ToString
                    Else
                        ausgabe &= "," & FinOn.finon_firma.ToString & ":Fehler"
                    End If

                Next
            End If
        End If

        ' SubStr from index 1 is applied to the joined string, then the result passes through
        ' Fehler2Err.
        setTaskValue(TaskID, "ausgabe", "Ergebnis für " & Fehler2Err(StringExtensions.SubStr(ausgabe, 1)))

        If WSchk = False Then setTaskStatus(TaskID, "FEHLER!", "FinOn fehlerhafte Zugangsdaten!", "stop", "")
        FinOn = Nothing

        Return do_Databox_WS
    End Function

    ''' <summary>
    ''' Creates an Edikte for the task, returns the result of start_Edikte, then clears the object's
    ''' inet reference.
    ''' </summary>
    Public Function start_edikte(ByVal TaskID) As Object
        Dim Edikte As Edikte = Nothing
        Edikte = New Edikte
        Edikte.TaskID = CStr(TaskID)
        start_edikte = Edikte.start_Edikte()
        Edikte.inet = Nothing
    End Function

End Module

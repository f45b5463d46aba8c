' Lets the user choose which notification codes from a fixed catalogue are hidden, and stores them
' as a comma-separated code list in the setting hide_finon_mitteilungen. Load reads that list and
' ticks each matching row. speichern_Click writes the ticked codes back to the settings table and
' then queues a start_readsettings task.
Imports basix
Public Class Mitteilungen

    Private Sub Mitteilungen_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Splitting on commas gives one code per element, so a stored "BINFO,BUMI" becomes
        ' {"BINFO","BUMI"}.
        Dim curValue() = Split(dbGHOST.getSetting("hide_finon_mitteilungen", "BINFO", False, "s", ""), ",")
        ListView1.View = View.Details
        ListView1.CheckBoxes = True
        ListView1.Columns.Add("Anbringen", 80, HorizontalAlignment.Left)
        ListView1.Columns.Add("Text", 300, HorizontalAlignment.Left)

        ' Each pipe-separated entry has the form "code;text". The code goes into the first column
        ' and into Tag, and it is what gets saved, so changing a code here leaves any saved
        ' selection that used it unmatched.
        For Each it In "WIEREGER;Androhung einer Zwangsstrafe gemäß § 16 Abs. 1 WiEReG|AENBIL;Änderung des Bilanzstichtages|AENVZ;Änderung der Vorauszahlung|ALF1;Information zur Gewährung der Familienbeihilfe|ANF_STNR;Anforderung FASTNR|ANMPT;Anmeldung zu FinanzOnline|AUFH;Aufhebung gem. § 299 (1) BAO|AUSEH;Aussetzung der Einhebung gem. § 212a BAO|BA;Bekanntgabe Betriebsaufgabe|BERU;Beschwerde/Berufung gem. § 243 BAO|BINFO;Bescheidinformation|BPAKD;Prüfungsankündigung|BUMI;Kontoinformation/Buchungsmitteilung|BVE2;Zustimmung zur 2. BVE gem. § 276 (5) BAO|EIMIT;Benachrichtigung über Vierteljahresfälligkeiten|ENDG;Endgültigkeitserklärung gem. § 200 (2) BAO|EWBESCH;Bescheidkopie des Einheitswertes|EWFORT;Wert-, Art- oder Zurechnungsfortschreibung|FRBERU;Fristverlängerung Berufungsfrist|FRMBA;Fristverlängerung Mängelbehebungsauftrag|FRVOR;Fristverlängerung Vorhaltsbeantwortung|NSA;Nachsichtsansuchen|RAK;Ersuchen (Rechts)auskünfte|RAMIT;Mitteilung Rückstandsbescheinigung|SABVB;Vorlagebericht|SBM_A;Buchungsrelevante Daten (Anmeldung)|SBM_I;Buchungsrelevante Daten (Immobilienertragsteuer)|SONST;Sonstige Anbringen und Anfragen|UBEIL;Eilnachrichtverzichtserklärung|UBFIRM;Unbedenklichkeitsbescheinigung Firmenbuch|UBSA;Unbedenklichkeitsbescheinigung Staatsbürgerschaft/Aufenthalt|VERF213A;Mitteilung über die Vergabe einer Steuernummer|VERF213B;Abtretungsmitteilung|VORL;Vorlageantrag gem. § 276 (2) BAO|255;Zurücknahme der Berufung gem. § 255 (3) BAO|293;Berichtigung gem. § 293 BAO|293A;Berichtigung gem. § 293a BAO|293B;Berichtigung gem. § 293b BAO|295A;Änderung gem. § 295a BAO|303;Wiederaufnahme gem. § 303 (1) BAO|308;Wiedereinsetzung gem. § 308 (1) BAO".Split("|")
            Dim items = it.Split(";")
            Dim lvi = ListView1.Items.Add(items(0))
            lvi.Tag = items(0)
            lvi.SubItems.Add(items(1))
            ' The match is exact and case-sensitive, so with {"BINFO","BUMI"} only those two rows
            ' start ticked.
            If Array.IndexOf(curValue, items(0)) > -1 Then
                lvi.Checked = True
            End If
        Next
    End Sub

    Private Sub speichern_Click(sender As Object, e As EventArgs) Handles speichern.Click
        Dim res = ""
        ' Codes are appended in list order rather than tick order, each with a leading comma.
        For ln = 0 To ListView1.Items.Count - 1
            If ListView1.Items(ln).Checked = True Then
                res &= "," & ListView1.Items(ln).Tag
            End If
        Next
        ' Drops the first comma, so ",BINFO,BUMI" becomes "BINFO,BUMI".
        If res <> "" Then res = res.Substring(1)
        ' With nothing ticked, a single space is stored. On the next load it splits to {" "},
        ' which matches no code, so every row stays unticked.
        If res = "" Then res = " "
        dbGHOST.execSQL("update settings set entry='" & res & "' where ekey='hide_finon_mitteilungen';", False)
        Dim el() = New Object() {"warten", 0, Now(), "Einstellungen neu einlesen", "zur Taskliste hinzugefügt"}
        ' The update only changes the database row. The queued start_readsettings task, whose text
        ' says the settings are to be read in again, is added with status "warten" and the current
        ' time.
        dbGHOST.addTask(el, "start_readsettings")
        MsgBox("Ihre Auswahl wurde gespeichert.")
    End Sub
End Class

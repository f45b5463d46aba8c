/*
 * Exposes a set of web service operations, each forwarding to one SOAP instance held in the ghost
 * field, which is created on first use by whichever method runs first. Most operations do one of
 * three things: start a job and return ghost's long result, query a task's state by its numeric
 * TaskID, or fetch rows through ghost.getDataset. That last call takes a table name, a column
 * list, a result name, a sort order and a filter condition. Filters are built here by string
 * concatenation, so the methods that take free text reshape or check it before it goes into the
 * condition.
 */
using PelnoLia;
using System;
using System.Web;
using System.Web.Services;
using System.Data;

[WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
[WebService(Namespace = "http://service.example/bmdghost")]
public class PelnoLiaSvc : WebService {
    /// <summary>
    /// Starts null because the constructor leaves it unset; every web method checks it and calls
    /// initGhost first, so callers never need to initialise it themselves.
    /// </summary>
    private SOAP ghost;

    public PelnoLiaSvc() {
    }
    /// <summary>
    /// Creates the SOAP instance; it is called only from the null checks at the top of the web
    /// methods.
    /// </summary>
    private void initGhost() {
        ghost = new SOAP();
    }
    /// <summary>
    /// Throws ArgumentException naming the parameter unless the first eight characters are all
    /// ASCII digits, the JJJJMMTT layout the date method slices. Anything after the eighth
    /// character is neither checked nor used. A shorter string fails earlier with Substring's range
    /// exception, and null fails with a null reference exception.
    /// </summary>
    private static void requireDateDigits(string value, string name) {
        string digits = value.Substring(0, 8);
        foreach (char c in digits) {
            if (c < '0' || c > '9')
                throw new ArgumentException("Datum muss im Format JJJJMMTT angegeben werden.", name);
        }
    }
    [WebMethod]
    public long SVSCockpitStart(SVSSettings settings) {
        if (ghost == null)
            initGhost();
        return ghost.SVSCockpitStart(settings);
    }
    [WebMethod]
    public SVSTaskState getSVSTaskState(long TaskID) {
        if (ghost == null) initGhost();
        // The task id is passed to ghost as its decimal string, as in getTaskState, getTaskState2
        // and quitTask. getLohnzettel and the getVollmachtStatus methods pass the long itself.
        return ghost.getSVSTaskState(Convert.ToString(TaskID));
    }
    [WebMethod]
    public DataSet getSVSCockpitErfassteKlienten(long TaskID) {
        if (ghost == null) initGhost();
        // The filter combines the task id with status 'erfasst'. Since TaskID is a long, its text
        // is only digits with perhaps a leading minus. Rows are sorted by SVNR ascending.
        return ghost.getDataset("SVSTaskKlienten", "SVNR,Name", "SVSErfassteKlienten", "SVNR asc", "taskid='" + TaskID.ToString() + "' and status='erfasst'", TaskID.ToString(), false);
    }
    [WebMethod]
    public long WeBeKu_Beschaeftigtenstand(long Firma, string BeitragskontoNr, string FAStNr, string Stichtag, string FinOnlineTeilnehmer, string FinOnlineBenutzer, string FinOnlinePin) {
        if (ghost == null) initGhost();
        // Stichtag and the credentials are forwarded as given, without the digit check used for
        // the date range query.
        return ghost.WeBeKu_Beschaeftigtenstand(Firma, BeitragskontoNr, FAStNr, Stichtag, FinOnlineTeilnehmer, FinOnlineBenutzer, FinOnlinePin);
    }
    [WebMethod]
    public long WeBeKu_Beitragskonto(long Firma, string BeitragskontoNr, string FAStNr, string FinOnlineTeilnehmer, string FinOnlineBenutzer, string FinOnlinePin) {
        if (ghost == null) initGhost();
        return ghost.WeBeKu_Beitragskonto(Firma, BeitragskontoNr, FAStNr, FinOnlineTeilnehmer, FinOnlineBenutzer, FinOnlinePin);
    }
    [WebMethod]
    public long WeBeKu_Beitragskonto2(long Firma, string BeitragskontoNr, string FAStNr, string FinOnlineTeilnehmer, string FinOnlineBenutzer, string FinOnlinePin, int Zeitraum, string BuDatVon, string BuDatBis, string BeiZRVon, string BeiZRBis) {
        if (ghost == null) initGhost();
        // Zeitraum and the four date strings go to ghost unparsed.
        return ghost.WeBeKu_Beitragskonto2(Firma, BeitragskontoNr, FAStNr, FinOnlineTeilnehmer, FinOnlineBenutzer, FinOnlinePin, Zeitraum, BuDatVon, BuDatBis, BeiZRVon, BeiZRBis);
    }
    [WebMethod]
    public DataSet getWeBeKuBeitragskonto(long TaskID) {
        if (ghost == null) initGhost();
        // Uses the same column list as getWeBeKuBeitragskontoVonBis, but restricted to one task
        // and ordered by id ascending.
        return ghost.getDataset("gkkbeitragskonto", "Beitragskontonummer,Kontoinhaber,Waehrung,Sozialversicherungstraeger,Beitragszeitraum,Buchungstext,Buchungsdatum,Wertstellungsdatum,Soll,Haben,Saldo,Buchungszustand", "Beitragskonto", "id asc", "taskid='" + TaskID.ToString() + "'", TaskID.ToString(), true);
    }
    [WebMethod]
    public DataSet getWeBeKuBeitragskontoVonBis(string VonDatum, string BisDatum) {
        if (ghost == null) initGhost();
        // Both dates are checked before any slicing, so a non-digit input ends in
        // ArgumentException before a filter is built.
        requireDateDigits(VonDatum, "VonDatum");
        requireDateDigits(BisDatum, "BisDatum");
        // A value laid out as YYYYMMDD becomes YYYY-MM-DD 00:00:00. The end value below gets
        // 23:59:59, so both boundary days are covered in full.
        string __von = VonDatum.Substring(0, 4) + "-" + VonDatum.Substring(4, 2) + "-" + VonDatum.Substring(6, 2) + " 00:00:00";
        string __bis = BisDatum.Substring(0, 4) + "-" + BisDatum.Substring(4, 2) + "-" + BisDatum.Substring(6, 2) + " 23:59:59";
        // The timestamps are wrapped in # delimiters and compared inclusively on Buchungsdatum.
        // Unlike getWeBeKuBeitragskonto, the condition has no taskid term.
        return ghost.getDataset("gkkbeitragskonto", "Beitragskontonummer,Kontoinhaber,Waehrung,Sozialversicherungstraeger,Beitragszeitraum,Buchungstext,Buchungsdatum,Wertstellungsdatum,Soll,Haben,Saldo,Buchungszustand", "Beitragskonto", "id asc", "Buchungsdatum>=#" + __von + "# and Buchungsdatum<=#" + __bis + "#", "", true);
    }
    [WebMethod]
    public long LohnzettelAbfrage(string FASteuerNummer, Int16 Jahr) {
        if (ghost == null) initGhost();
        return ghost.LohnzettelAbfrage(FASteuerNummer, Jahr);
    }
    [WebMethod]
    public bool enableTaskprocessing(bool TrueFalse) {
        if (ghost == null) initGhost();
        return ghost.enableTaskprocessing(TrueFalse);
    }
    [WebMethod]
    public long Uebertragungsantrag(double Betrag, string FAStNr_Mandant) {
        if (ghost == null) initGhost();
        // The amount is sent as text with exactly two decimals, so 7.5 becomes 7.50. The decimal
        // separator follows the current thread culture.
        return ghost.Uebertragungsantrag(Betrag.ToString("0.00"), FAStNr_Mandant);
    }
    [WebMethod]
    public Lohnzettel[] getLohnzettel(long TaskID) {
        if (ghost == null) initGhost();
        return ghost.getLohnzettel(TaskID);
    }
    [WebMethod]
    public long Jahreszusammenstellung(string FASteuerNummer, Int16 Jahr) {
        if (ghost == null) initGhost();
        return ghost.Jahreszusammenstellung(FASteuerNummer, Jahr);
    }
    [WebMethod]
    public long readSettings() {
        if (ghost == null) initGhost();
        return ghost.readSettings();
    }
    [WebMethod(Description = "Version des PelnoLia-Dienstes")]
    public string getVersion() {
        if (ghost == null) initGhost();
        // Returns ghost's SOAPVersion property; nothing is stored in this class.
        return ghost.SOAPVersion;
    }
    [WebMethod(Description = "Pfad von BMDGhost")]
    public string getInfo() {
        if (ghost == null) initGhost();
        // A semicolon is appended to Ghostpfad, so even an empty path yields a one-character
        // answer.
        return ghost.Ghostpfad + ";";
    }
    [WebMethod]
    public string getGhostSetting(string sKey) {
        if (ghost == null) initGhost();
        // The key is forwarded unchecked; what an unknown key returns is decided by ghost.
        return ghost.getGhostSetting(sKey);
    }
    [WebMethod]
    public long Zahlungsplan(string FASteuerNummer, long Firma, string eMail) {
        if (ghost == null) initGhost();
        return ghost.Zahlungsplan(FASteuerNummer, Firma, eMail);
    }
    [WebMethod]
    public DataSet getJahreszusammenstellung(long TaskID) {
        if (ghost == null) initGhost();
        // Rows for the task are ordered by id descending.
        return ghost.getDataset("jahreszusammenstellung", "abgart,betrag,info", "Jahreszusammenstellung", "id desc", "taskid='" + TaskID.ToString() + "'", TaskID.ToString(), false);
    }
    [WebMethod]
    public DataSet getAbgabenkonto(long TaskID) {
        if (ghost == null) initGhost();
        // Rows whose info equals the marker GHOSTZRFIX are left out. Sorting is by belegdat
        // descending, with ties broken by id descending.
        return ghost.getDataset("abgabenkonto", "belegdat,betrag,info", "Abgabenkonto", "belegdat desc,id desc", "taskid='" + TaskID.ToString() + "' and info<>'GHOSTZRFIX'", TaskID.ToString(), true);
    }
    [WebMethod]
    public DataSet getVMSpiegel(long FIRMENNR) {
        if (ghost == null) initGhost();
        // With a FIRMENNR of zero or below, the condition stays the literal true rather than a
        // firma comparison. A positive number such as 42 becomes firma=42, unquoted because it is
        // numeric.
        string __con = "true";
        if (FIRMENNR > 0) {
            __con = "firma=" + FIRMENNR.ToString();
        }
        return ghost.getDataset("vollmachtsspiegel", "dst,fastnr,bereich,team,vname,anschriftkurz,p90,steuer,zustell,geld,qab,qbis,firma,notify,saldo,saldoper,letzteabfrage", "Vollmachtsspiegel", "firma, fastnr", __con, "", false);
    }
    [WebMethod]
    public DataSet getSaldo(string FAStNr) {
        if (ghost == null) initGhost();
        // Reshapes the tax number into two characters, a space, three characters, a slash and the
        // rest, so 123456789 becomes 12 345/6789. Input shorter than five characters throws from
        // Substring.
        string __fastnr = FAStNr.Substring(0, 2) + " " + FAStNr.Substring(2, 3) + "/" + FAStNr.Substring(5);
        // Doubling single quotes keeps any apostrophe inside the quoted fastnr literal of the
        // filter.
        __fastnr = __fastnr.Replace("'", "''");
        // The condition requires p90 to start with J and fastnr to match. The column list begins
        // with top 1, and rows are ordered by saldo descending.
        return ghost.getDataset("vollmachtsspiegel", "top 1 fastnr,vname,saldo,saldoper,letzteabfrage", "Vollmachtsspiegel", "saldo desc", "p90 like 'J%' and fastnr='" + __fastnr + "'", "", false);
    }
    [WebMethod]
    public DataSet getSaldo2(string FAStNr) {
        if (ghost == null) initGhost();
        string __fastnr = FAStNr.Substring(0, 2) + " " + FAStNr.Substring(2, 3) + "/" + FAStNr.Substring(5);
        __fastnr = __fastnr.Replace("'", "''");
        // Same query as getSaldo, with faellig, nfaellig and aussetzung added to the columns.
        return ghost.getDataset("vollmachtsspiegel", "top 1 fastnr,vname,saldo,saldoper,faellig,nfaellig,aussetzung,letzteabfrage", "Vollmachtsspiegel", "saldo desc", "p90 like 'J%' and fastnr='" + __fastnr + "'", "", false);
    }
    [WebMethod]
    public DataSet getSaldo3(string FAStNr) {
        if (ghost == null) initGhost();
        string __fastnr = FAStNr.Substring(0, 2) + " " + FAStNr.Substring(2, 3) + "/" + FAStNr.Substring(5);
        __fastnr = __fastnr.Replace("'", "''");
        // Same query as getSaldo2, with dst added as the first column after top 1.
        return ghost.getDataset("vollmachtsspiegel", "top 1 dst,fastnr,vname,saldo,saldoper,faellig,nfaellig,aussetzung,letzteabfrage", "Vollmachtsspiegel", "saldo desc", "p90 like 'J%' and fastnr='" + __fastnr + "'", "", false);
    }
    [WebMethod]
    public long manuellesAutoverbuchen(string FASteuerNummer, long Firma) {
        if (ghost == null) initGhost();
        return ghost.manuellesAutoverbuchen(FASteuerNummer, Firma);
    }
    [WebMethod]
    public BusyTask IsBusyTaskState() {
        if (ghost == null) initGhost();
        return ghost.IsBusyTaskState();
    }
    [WebMethod]
    public TaskState getTaskState(long TaskID) {
        if (ghost == null) initGhost();
        // getTaskState and getTaskState2 differ only in the ghost method called and the result
        // type returned.
        return ghost.getTaskState(Convert.ToString(TaskID));
    }
    [WebMethod]
    public TaskState2 getTaskState2(long TaskID) {
        if (ghost == null) initGhost();
        return ghost.getTaskState2(Convert.ToString(TaskID));
    }
    [WebMethod]
    public bool quitTask(long TaskID) {
        if (ghost == null) initGhost();
        return ghost.quitTask(Convert.ToString(TaskID));
    }
    [WebMethod]
    public long VMSpiegelAktualisieren() {
        if (ghost == null) initGhost();
        return ghost.VMSpiegelAktualisieren();
    }
    [WebMethod]
    public long FinOnAbfrage(string FASteuerNummer) {
        if (ghost == null) initGhost();
        return ghost.FinOnAbfrage(FASteuerNummer);
    }
    [WebMethod]
    public long VollmachtStatus(string FASteuerNummer, long FIRMENNR) {
        if (ghost == null) initGhost();
        return ghost.VollmachtStatus(FASteuerNummer, FIRMENNR);
    }
    [WebMethod]
    public VollmachtResponse getVollmachtStatus(long TaskID) {
        if (ghost == null) initGhost();
        // The numbered getVollmachtStatus variants each call the ghost method with the same suffix
        // and return its matching response type unchanged.
        return ghost.getVollmachtStatus(TaskID);
    }
    [WebMethod]
    public VollmachtResponse2 getVollmachtStatus2(long TaskID) {
        if (ghost == null) initGhost();
        return ghost.getVollmachtStatus2(TaskID);
    }
    [WebMethod]
    public VollmachtResponse3 getVollmachtStatus3(long TaskID) {
        if (ghost == null) initGhost();
        return ghost.getVollmachtStatus3(TaskID);
    }
    [WebMethod]
    public VollmachtResponse4 getVollmachtStatus4(long TaskID) {
        if (ghost == null) initGhost();
        return ghost.getVollmachtStatus4(TaskID);
    }
    [WebMethod]
    public long VollmachtAendern(VollmachtRequest vmreq) {
        if (ghost == null) initGhost();
        // The four VollmachtAendern variants likewise pass their request type straight through and
        // return ghost's long result.
        return ghost.VollmachtAendern(vmreq);
    }
    [WebMethod]
    public long VollmachtAendern2(VollmachtRequest2 vmreq) {
        if (ghost == null) initGhost();
        return ghost.VollmachtAendern2(vmreq);
    }
    [WebMethod]
    public long VollmachtAendern3(VollmachtRequest3 vmreq) {
        if (ghost == null) initGhost();
        return ghost.VollmachtAendern3(vmreq);
    }
    [WebMethod]
    public long VollmachtAendern4(VollmachtRequest4 vmreq) {
        if (ghost == null) initGhost();
        return ghost.VollmachtAendern4(vmreq);
    }
}

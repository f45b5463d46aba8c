' Keeps the finonlogins table in a list view. The constructor builds one shared OleDb command that
' selects all rows, and refreshList runs it, passing the four credential columns through decrypt
' and basix.show1stn before showing them. Clicking a column header rewrites only the ORDER BY tail
' of that command and reloads, so the chosen order holds for later refreshes. Adding encrypts the
' credential fields into an insert, and removing deletes by the row id kept in each item's Name.
' Listing and sorting do nothing if the command could not be built.
Imports System.Data.OleDb
Public Class frmFOAT
  Dim sqlCom As OleDbCommand
  Dim rs As OleDbDataReader
  Dim sort As String = "FirmenNr asc,Teilnehmer asc"
  Dim orgsort As String = "FirmenNr asc,Teilnehmer asc"
  Dim dbConnected As Boolean = False
  ''' <summary>
  ''' Subitem buffer that refreshList fills for each row; fresh objects are made per row so no two
  ''' rows share subitems.
  ''' </summary>
  Dim lvsi(5) As ListViewItem.ListViewSubItem
  ''' <summary>
  ''' Index of the column whose header shows the sort image, so the next click can clear it.
  ''' </summary>
  Dim psortidx As Integer = 0

  '**************** Form ****************
  Public Sub New()

    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()

    ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
    ' The command text is set only here; lv_ColumnClick later swaps just the part after "by".
    Try
      sqlCom = basix.dbGHOST.sqlBMDGHOST.CreateCommand
      sqlCom.CommandText = "select * from finonlogins order by " + sort
      dbConnected = True
    Catch ex As Exception
      dbConnected = False
      basix.doLog(ex.Message,False)
    End Try
  End Sub

  Private Sub frmFOAT_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    lv.Columns.Add("FirmenNr", "FirmenNr", 60, HorizontalAlignment.Left, "")
    lv.Columns.Add("Teilnehmer", "Teilnehmer", 85, HorizontalAlignment.Left, "")
    lv.Columns.Add("Benutzer", "Benutzer", 85, HorizontalAlignment.Left, "")
    lv.Columns.Add("Pin", "PIN", 85, HorizontalAlignment.Left, "")
    lv.Columns.Add("BenutzerWS", "Benutzer WS", 85, HorizontalAlignment.Left, "")
    lv.Columns.Add("PinWS", "PIN WS", 85, HorizontalAlignment.Left, "")
    lvsi(0) = New ListViewItem.ListViewSubItem
    lvsi(1) = New ListViewItem.ListViewSubItem
    lvsi(2) = New ListViewItem.ListViewSubItem
    lvsi(3) = New ListViewItem.ListViewSubItem
    lvsi(4) = New ListViewItem.ListViewSubItem
    refreshList()

  End Sub

  Public Sub refreshList()
    Dim foidx As Integer = -1
    If Not dbConnected Then Exit Sub

    Try
      ' FocusedItem is Nothing when no item has focus, so reading Index throws; the empty Catch
      ' leaves foidx at -1 and nothing is reselected.
      foidx = lv.FocusedItem.Index
    Catch ex As Exception
    End Try

    ' EndUpdate is in the Finally, so the list repaints even if the reader fails partway.
    lv.BeginUpdate()
    Try
    lv.Items.Clear()

    rs = sqlCom.ExecuteReader
    While (rs.Read())
      ' The item text is FirmenNr, which addLogin_Click searches for duplicates; Name holds the id
      ' that removal deletes by.
      Dim lvi As ListViewItem = lv.Items.Add(rs.Item("FirmenNr"))
      lvi.Name = rs.Item("id")

      For i As Integer = 0 To 4
        lvsi(i) = New ListViewItem.ListViewSubItem
      Next

      lvsi(0).Text = rs.Item("Teilnehmer")
      lvsi(1).Text = basix.show1stn(decrypt(rs.Item("Benutzer")),3)
      lvsi(2).Text = basix.show1stn(decrypt(rs.Item("Pin")),3)
      lvsi(3).Text = basix.show1stn(decrypt(rs.Item("BenutzerWS")),3)
      lvsi(4).Text = basix.show1stn(decrypt(rs.Item("PinWS")),3)

      lvi.SubItems.AddRange(lvsi)

    End While
    rs.Close()
    ' Focus is restored by position, not by id: a focused index of 3 with only 3 rows left is
    ' skipped.
    If (foidx > -1) And (lv.Items.Count > foidx) Then
      lv.Items(foidx).Focused = True
      lv.Items(foidx).Selected = True
      lv.Items(foidx).EnsureVisible()
    End If
    Finally
      If rs IsNot Nothing Then rs.Close()
      lv.EndUpdate()
    End Try


  End Sub
  Private Sub lv_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lv.ColumnClick
    If Not dbConnected Then Exit Sub
    Dim ColumnNumber As Integer = e.Column
    Dim strSort As String = "`" + lv.Columns.Item(ColumnNumber).Name + "`"
    lv.Columns.Item(psortidx).ImageKey = ""
    psortidx = ColumnNumber
    ' IndexOf(" by ") finds the space before "by", so +3 lands on the space after it; the tail is
    ' then " FirmenNr asc,Teilnehmer asc".
    Dim asp = sqlCom.CommandText.IndexOf(" by ") + 3
    Dim sqlOrderBy As String = sqlCom.CommandText.Substring(asp)
    ' The tail must contain the backticked name, so the first click on FirmenNr gives asc even
    ' though the initial order already uses it; the next click gives desc and the one after gives
    ' asc again.
    If (sqlOrderBy.Contains(strSort)) Then
      If (sqlOrderBy.Contains(" asc")) Then
        sort = strSort + " desc"
        lv.Columns.Item(ColumnNumber).ImageKey = "desc"
      Else
        sort = strSort + " asc"
        lv.Columns.Item(ColumnNumber).ImageKey = "asc"
      End If
    Else
      sort = strSort + " asc"
      lv.Columns.Item(ColumnNumber).ImageKey = "asc"
    End If
    ' Substring(0, asp) keeps the text up to and including "by", then the new single-column order
    ' is appended.
    sqlCom.CommandText = sqlCom.CommandText.Substring(0, asp) + " " + sort

    refreshList()

  End Sub

  Private Sub addLogin_Click(sender As Object, e As EventArgs) Handles addLogin.Click
    Dim fn As String = FirmenNr.Text.Trim
    If fn = "" Then
      MsgBox("Alle Felder müssen Inhalte aufweisen!",vbExclamation + vbOKOnly,"Eintrag hinzufügen")
    ElseIf Not fn.All(AddressOf Char.IsDigit) Then
      MsgBox("FirmenNr muss eine Zahl sein!",vbExclamation + vbOKOnly,"Eintrag hinzufügen")
    Else
      Dim lvi As ListViewItem = Nothing
      If lv.Items.Count > 0 Then
        ' This is an exact match against the item text (FirmenNr) only. The count check keeps
        ' start index 0 valid.
        lvi = lv.FindItemWithText(fn,False,0,False)
      End If
      If Not IsNothing(lvi) Then
        MsgBox("Eintrag für diese FirmenNr bereits vorhanden!" + lvi.Text,vbExclamation + vbOKOnly,"Eintrag hinzufügen")
      Else
        Dim teiln As String = Teilnehmer.Text.Trim
        Dim benu As String = Benutzer.Text.Trim
        Dim pinText As String = Pin.Text.Trim
        Dim benuWS As String = BenutzerWS.Text.Trim
        Dim pinWSText As String = PinWS.Text.Trim
        If teiln = "" Or benu = "" Or pinText = "" Or benuWS = "" Or pinWSText = "" Then
          MsgBox("Alle Felder müssen Inhalte aufweisen!",vbExclamation + vbOKOnly,"Eintrag hinzufügen")
        Else
          ' Apostrophes in Teilnehmer are doubled for the SQL literal. The input fields are
          ' cleared only after the insert and reload.
          basix.dbGHOST.execSQL("insert into finonlogins (FirmenNr,Teilnehmer,Benutzer,Pin,BenutzerWS,PinWS) values(" + fn + ",'" + teiln.Replace("'", "''") + "','" + encrypt(benu) + "','" + encrypt(pinText) + "','" + encrypt(benuWS) + "','" + encrypt(pinWSText) + "');",True)
          refreshList()
          FirmenNr.Text = ""
          Teilnehmer.Text = ""
          Benutzer.Text = ""
          Pin.Text = ""
          BenutzerWS.Text = ""
          PinWS.Text = ""
        End If
      End If
    End If
  End Sub

  Private Sub EintragEntfernenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EintragEntfernenToolStripMenuItem.Click
    Try
      ' With nothing selected, SelectedItems(0) throws, and the Catch shows the hint to click
      ' inside the list.
      Dim lvi As ListViewItem = lv.SelectedItems(0)
      Dim fonID As String = lvi.Name
      Dim fn As String = lvi.Text
      If MsgBox("Eintrag für FirmenNr " + fn + " entfernen?",vbQuestion + vbYesNo,"Eintrag entfernen") = vbYes Then
        basix.dbGHOST.execSQL("delete * from finonlogins where id=" & fonID & ";", False)
        ' Selection and focus are cleared first, so refreshList does not reselect the old index,
        ' which would now point at the next row.
        lv.SelectedItems.Clear()
        lv.FocusedItem.Focused = False
        refreshList()
      End If
    Catch ex As Exception
      MsgBox("Bitte innerhalb der Liste klicken!",vbInformation + vbOKOnly,"Eintrag entfernen")
    End Try
  End Sub

  Private Sub lv_DoubleClick(sender As Object, e As EventArgs) Handles lv.DoubleClick
    ' SubItems(0) is the FirmenNr text, so Item(1) is the Teilnehmer column.
    Teilnehmer.Text = lv.SelectedItems.Item(0).SubItems.Item(1).Text
  End Sub
End Class

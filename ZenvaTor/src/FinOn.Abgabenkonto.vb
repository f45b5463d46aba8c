' Looks up tax-office accounts and texts in the GHOST database. Each function opens its own OleDb
' connection, runs one parameterized query, reads at most the first row into its return value and
' ignores any later rows. The SQL uses positional "?" placeholders, so parameters must be added in
' the order they appear in the query; the names given to AddWithValue do not matter. Appending ""
' turns a Nothing argument into an empty string before it is bound.
Imports System.Data.OleDb

Partial Public Class FinOn

    Public Function getAbgabeInfo(aart)
        ' Preset so that the given art comes back unchanged when no row with an empty or null
        ' fastnr matches.
        getAbgabeInfo = aart

        Dim cmds As String
        cmds = "SELECT text from finon_abgabekonten where (fastnr='' or fastnr is null) and art like ? order by fastnr desc"

        Using cn As New Data.OleDb.OleDbConnection(GHFX.dbGHOST.connectionString)
            cn.Open()
            Using cmd As New Data.OleDb.OleDbCommand(cmds, cn)
                cmd.Parameters.AddWithValue("@art", aart & "")
                Using dr As Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                    If dr.Read Then
                        getAbgabeInfo = GHFX.n2s(dr(0))
                    End If
                    ' Exit Function leaves through the Using blocks, which still dispose the
                    ' reader, command and connection.
                    Exit Function
                End Using
            End Using
        End Using
    End Function

    Public Function getAbgabeKonto(fastnr, xin)
        getAbgabeKonto = ""

        Dim cmds As String

        ' Descending order puts a row for the given fastnr ahead of the empty-fastnr default rows,
        ' so the specific account wins. If neither exists, the result stays "".
        cmds = "SELECT konto from finon_abgabekonten where (fastnr=? or fastnr is null or fastnr='') and art like ? order by fastnr desc"

        Using cn As New Data.OleDb.OleDbConnection(GHFX.dbGHOST.connectionString)
            cn.Open()
            Using cmd As New Data.OleDb.OleDbCommand(cmds, cn)
                cmd.Parameters.AddWithValue("@fastnr", fastnr & "")
                cmd.Parameters.AddWithValue("@art", xin & "")
                Using dr As Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                    If dr.Read Then
                        getAbgabeKonto = GHFX.n2s(dr(0))
                    End If
                    Exit Function
                End Using
            End Using
        End Using
    End Function

    Public Function getVerrechnungskonten(fastnr) As Verrechnungskonten
        getVerrechnungskonten = New Verrechnungskonten
        ' Status stays False when fastnr has no row. There is no default-row fallback here, so
        ' callers must check Status before using the fields.
        getVerrechnungskonten.Status = False

        Dim cmds As String
        cmds = "SELECT finanzamtskonto,gelderunterwegs,unklarezahlung,mavstartdate from finon_verrechnungskonten where fastnr=?"
        Using cn As New Data.OleDb.OleDbConnection(GHFX.dbGHOST.connectionString)
            cn.Open()
            Using cmd As New Data.OleDb.OleDbCommand(cmds, cn)
                cmd.Parameters.AddWithValue("@fastnr", fastnr & "")
                Using dr As Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                    If dr.Read Then
                        getVerrechnungskonten.Finanzamtskonto = GHFX.n2s(dr(0))
                        getVerrechnungskonten.Gelder_unterwegs = GHFX.n2s(dr(1))
                        getVerrechnungskonten.unklare_Zahlung = GHFX.n2s(dr(2))
                        getVerrechnungskonten.mavStartDate = CDate(GHFX.n2no(dr(3)))
                        getVerrechnungskonten.Status = True
                    End If
                    Exit Function
                End Using
            End Using
        End Using
    End Function

    Public Function getAbgabeKontoInfo(fastnr As String, xin As String) As AbgabeKontoInfo
        getAbgabeKontoInfo = New AbgabeKontoInfo
        getAbgabeKontoInfo.Status = False
        Dim cmds As String
        ' A row matches when its info is a prefix of xin: for info "ABC" and xin "ABCDE", Left
        ' gives "ABC". Several matching prefixes for the same fastnr come back in no set order.
        cmds = "SELECT konto,text from finon_abgabekonteninfo where (fastnr=? or fastnr is null or fastnr='') and info is not null and info like Left(?,len(info)) order by fastnr desc"
        Using cn As New Data.OleDb.OleDbConnection(GHFX.dbGHOST.connectionString)
            cn.Open()
            Using cmd As New Data.OleDb.OleDbCommand(cmds, cn)
                cmd.Parameters.AddWithValue("@fastnr", fastnr & "")
                cmd.Parameters.AddWithValue("@info", xin & "")
                Using dr As Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                    If dr.Read Then
                        getAbgabeKontoInfo.Konto = GHFX.n2s(dr(0))
                        getAbgabeKontoInfo.Text = GHFX.n2s(dr(1))
                        getAbgabeKontoInfo.Status = True
                    End If
                    Exit Function
                End Using
            End Using
        End Using
    End Function

End Class

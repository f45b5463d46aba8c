' Holds the shared state and helpers for the updater: untyped module fields filled from setup.xml,
' a logging shim, and a SQL Server discovery helper. getXML must return True before the xml*
' fields are read for a status report.
Imports System.Data.SqlClient
Imports TallaRio.VALNENEXGhostSupport

Module updfx
    Public xmlAppID
    Public xmlAppVersion
    Public xmlDBVersion
    Public xmlLicense
    Public targetSQLServer
    Public Ghostpfad
    Public proxy_http, proxy_https

    ''' <summary>
    ''' Logs element 1 as the message under element 0 as the category, and the icon argument is
    ''' ignored. For example, {"Update","x"} becomes doLogUpd("x", "Update", False).
    ''' </summary>
    Public Sub add2list(items, Optional icon = "info")
        doLogUpd(items(1), items(0), False)
    End Sub

    Public Function getSQLServer()
        Dim table As DataTable = System.Data.Sql.SqlDataSourceEnumerator.Instance.GetDataSources()
        Dim strout As String = String.Empty
        For Each row As DataRow In table.Rows
            ' Produces one "ServerName\InstanceName" line for each SQL Server data source found on
            ' the network.
            strout &= row("ServerName") & "\" & row("InstanceName") & System.Environment.NewLine
        Next
        Return strout
    End Function

    Public Function getXML()
        getXML = False
        If IO.File.Exists(getAppPath() & "\setup.xml") Then
            Dim ds As New DataSet
            Dim Datei As New IO.FileStream(getAppPath() & "\setup.xml", IO.FileMode.Open, IO.FileAccess.Read)
            Dim StrIn As New IO.StreamReader(Datei)
            ds.ReadXml(StrIn)
            ' Only the first row of the settings table is read, and its four values are stored as
            ' untyped objects.
            Dim dr As DataRow = ds.Tables("settings").Rows(0)
            xmlAppID = dr("AppID")
            xmlAppVersion = dr("AppVersion")
            xmlDBVersion = dr("DBVersion")
            xmlLicense = dr("License")
            Datei.Close()
            getXML = True
        End If
    End Function
End Module

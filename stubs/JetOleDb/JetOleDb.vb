' Stand-in for Microsoft Jet OLE DB (Provider=Microsoft.Jet.OLEDB.4.0 through System.Data.OleDb): the OleDb classes
' and members the code calls, handed on to SQLite through Mono.Data.Sqlite. It opens the file named in "Data Source"
' (password ignored) in WAL mode with a busy timeout, and translates the Jet SQL the code sends. Jet's functions are
' SQLite functions registered below; dates are stored as 'yyyy-MM-dd HH:mm:ss' text, local time.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Public Property ConnectionString As String
        Friend Inner As SqliteConnection

        Shared Sub New()
            For Each t In {GetType(JetNow), GetType(JetDateDiff), GetType(JetDateAdd), GetType(JetFormat), GetType(JetLeft), GetType(JetMid), GetType(JetLen), GetType(JetYear), GetType(JetFirst)}
                SqliteFunction.RegisterFunction(t)
            Next
        End Sub
        Public Sub New()
        End Sub
        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub
        Public Sub Open()
            Dim file = Regex.Match(ConnectionString, "Data Source\s*=\s*([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value.Trim.Replace("\", "/")
            Inner = New SqliteConnection("Data Source=" & file & ";FailIfMissing=True;Journal Mode=WAL")
            Inner.Open()
            Using c = Inner.CreateCommand()
                c.CommandText = "PRAGMA busy_timeout=30000;"
                c.ExecuteNonQuery()
            End Using
        End Sub
        Public Sub Close()
            If Inner IsNot Nothing Then Inner.Dispose()
            Inner = Nothing
        End Sub
        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand("", Me)
        End Function
        Public Function BeginTransaction(level As IsolationLevel) As OleDbTransaction
            Return New OleDbTransaction With {.Inner = Inner.BeginTransaction(level)}
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OleDbTransaction
        Friend Inner As SqliteTransaction
        Public Sub Commit()
            Inner.Commit()
        End Sub
        Public Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class

    ''' <summary>Parameters are bound by position to the ? marks; their names are ignored, as in Jet.</summary>
    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)
        ''' <summary>
        ''' AddWithValue returns nothing in this stub, while OleDb's returns the OleDbParameter it
        ''' added. Only the value is kept, so a type or size set on that parameter in OleDb has no
        ''' counterpart here.
        ''' </summary>
        Public Sub AddWithValue(name As String, value As Object)
            Values.Add(value)
        End Sub
        Public Sub Clear()
            Values.Clear()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public Property Transaction As OleDbTransaction
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub
        Friend Function Prepared() As SqliteCommand
            Dim c = Connection.Inner.CreateCommand()
            c.CommandText = JetSql.Translate(CommandText)
            ' This stub does not check whether Transaction is set while the connection has a
            ' transaction open. OleDb throws InvalidOperationException in that case.
            If Transaction IsNot Nothing Then c.Transaction = Transaction.Inner
            For Each v In Parameters.Values
                c.Parameters.Add(New SqliteParameter With {.Value = If(TypeOf v Is Date, JetSql.Stamp(v), v)})
            Next
            Return c
        End Function
        Public Function ExecuteNonQuery() As Integer
            Using c = Prepared()
                Return c.ExecuteNonQuery()
            End Using
        End Function
        Public Function ExecuteReader() As OleDbDataReader
            Dim c = Prepared()
            Return New OleDbDataReader With {.Inner = c.ExecuteReader(), .Command = c}
        End Function
        ''' <summary>
        ''' This does nothing in this stub. Each ExecuteNonQuery builds and disposes its own
        ''' SqliteCommand, and each reader disposes its command when closed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataReader
        Implements IDisposable
        Friend Inner As SqliteDataReader, Command As SqliteCommand
        ' Jet's Long Integer (counters, numbers) reads as Int32; SQLite gives Int64.
        Default Public ReadOnly Property Item(i As Integer) As Object
            Get
                Dim v = Inner.GetValue(i)
                If TypeOf v Is Long AndAlso v >= Integer.MinValue AndAlso v <= Integer.MaxValue Then Return CInt(v)
                Return v
            End Get
        End Property
        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Item(Inner.GetOrdinal(name))
            End Get
        End Property
        Public ReadOnly Property FieldCount As Integer
            Get
                Return Inner.FieldCount
            End Get
        End Property
        Public Function GetName(i As Integer) As String
            Return Inner.GetName(i)
        End Function
        Public Function Read() As Boolean
            Return Inner.Read()
        End Function
        Public Sub Close()
            Inner.Close()
            Command.Dispose()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Friend ReadOnly Inner As New SqliteDataAdapter
        Public ReadOnly Property SelectCommand As OleDbCommand

        Public Sub New(selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub
        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            Me.New(New OleDbCommand(selectCommandText, selectConnection))
        End Sub
        Public ReadOnly Property TableMappings As DataTableMappingCollection
            Get
                Return Inner.TableMappings
            End Get
        End Property
        ''' <summary>Returns the number of rows filled in; a closed connection is opened for the call, as OleDb does.</summary>
        Public Function Fill(dataSet As DataSet, Optional srcTable As String = "Table") As Integer
            Dim cn = SelectCommand.Connection, closed = cn.Inner Is Nothing
            If closed Then cn.Open()
            Try
                Dispose()
                Inner.SelectCommand = SelectCommand.Prepared()
                Return Inner.Fill(dataSet, srcTable)
            Finally
                If closed Then Dispose() : cn.Close()
            End Try
        End Function
        Public Function Update(dataSet As DataSet) As Integer
            Return Inner.Update(dataSet)
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            If Inner.SelectCommand IsNot Nothing Then Inner.SelectCommand.Dispose()
        End Sub
    End Class

    Public Class OleDbCommandBuilder
        Private ReadOnly Inner As SqliteCommandBuilder
        Public Sub New(adapter As OleDbDataAdapter)
            Inner = New SqliteCommandBuilder(adapter.Inner)
        End Sub
        Public Property QuotePrefix As String
            Get
                Return Inner.QuotePrefix
            End Get
            Set(value As String)
                Inner.QuotePrefix = value
            End Set
        End Property
        Public Property QuoteSuffix As String
            Get
                Return Inner.QuoteSuffix
            End Get
            Set(value As String)
                Inner.QuoteSuffix = value
            End Set
        End Property
    End Class

    ''' <summary>Rewrites what no SQLite function can serve: #date# literals, DELETE * FROM, TOP n, + joining text, Left( (a keyword in SQLite).</summary>
    Friend NotInheritable Class JetSql
        Private Shared ReadOnly Tokens As New Regex("'(?:[^']|'')*'(\s*\+)?|#([^#']*)#|\bdelete\s+\*\s+from\b|\+(?=\s*')|\bleft(?=\s*\()", RegexOptions.IgnoreCase)
        Private Shared ReadOnly Top As New Regex("^(\s*select\s+(?:distinct\s+)?)top\s+(\d+)\s+", RegexOptions.IgnoreCase)

        Friend Shared Function Translate(sql As String) As String
            sql = Tokens.Replace(sql, AddressOf Token)
            Dim m = Top.Match(sql)
            ' Jet's TOP n also returns the rows tied with the last one in the ORDER BY. LIMIT n
            ' stops at exactly n rows.
            If m.Success Then sql = m.Groups(1).Value & sql.Substring(m.Length).TrimEnd(" "c, ";"c, vbCr, vbLf) & " limit " & m.Groups(2).Value
            Return sql
        End Function
        Private Shared Function Token(m As Match) As String
            Dim s = m.Value
            If s.StartsWith("'") Then Return If(m.Groups(1).Success, s.Substring(0, s.LastIndexOf("+"c)) & "||", s)
            If s.StartsWith("#") Then Return "'" & Stamp(ToDate(m.Groups(2).Value)) & "'"
            If s = "+" Then Return "||"
            If s.Length = 4 Then Return "LeftStr"
            Return "delete from"
        End Function
        Friend Shared Function Stamp(d As Date) As String
            Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function
        Friend Shared Function ToDate(v As Object) As Date
            If TypeOf v Is Date Then Return v
            Return Date.Parse(CStr(v), CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>Jet's scalar functions; each subclass below names one. A Null argument gives Null.</summary>
    Friend MustInherit Class JetFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(a() As Object) As Object
            If a.Any(Function(x) IsDBNull(x)) Then Return DBNull.Value
            Select Case Me.GetType.Name
                Case "JetNow" : Return JetSql.Stamp(Now)
                Case "JetDateAdd" : Return JetSql.Stamp(DateAdd(CStr(a(0)), CDbl(a(1)), JetSql.ToDate(a(2))))
                ' The first argument is always read as a date, and Jet's pattern letters are
                ' mapped to .NET's. Jet's Format also accepts numbers and named formats such as
                ' "Short Date", which this stub does not.
                Case "JetFormat" : Return JetSql.ToDate(a(0)).ToString(CStr(a(1)).Replace("m", "M").Replace("n", "m").Replace("h", "H"), CultureInfo.InvariantCulture)
                Case "JetLeft" : Return Left(CStr(a(0)), CInt(a(1)))
                Case "JetMid" : Return If(a.Length > 2, Mid(CStr(a(0)), CInt(a(1)), CInt(a(2))), Mid(CStr(a(0)), CInt(a(1))))
                Case "JetLen" : Return Len(CStr(a(0)))
                Case "JetYear" : Return JetSql.ToDate(a(0)).Year
            End Select
            ' DateDiff counts the interval boundaries crossed between the two dates, as Jet does.
            Dim d1 = JetSql.ToDate(a(1)), d2 = JetSql.ToDate(a(2))
            Select Case LCase(a(0))
                Case "yyyy" : Return d2.Year - d1.Year
                Case "m" : Return (d2.Year - d1.Year) * 12 + d2.Month - d1.Month
                Case "d" : Return d2.Ticks \ TimeSpan.TicksPerDay - d1.Ticks \ TimeSpan.TicksPerDay
                Case "h" : Return d2.Ticks \ TimeSpan.TicksPerHour - d1.Ticks \ TimeSpan.TicksPerHour
                Case "n" : Return d2.Ticks \ TimeSpan.TicksPerMinute - d1.Ticks \ TimeSpan.TicksPerMinute
                ' Any other interval, such as "q" for quarters or "ww" for weeks, counts seconds
                ' in this stub, while Jet counts that interval.
                Case Else : Return d2.Ticks \ TimeSpan.TicksPerSecond - d1.Ticks \ TimeSpan.TicksPerSecond
            End Select
        End Function
    End Class
    <SqliteFunction(Name:="Now", Arguments:=0, FuncType:=FunctionType.Scalar)> Friend Class JetNow : Inherits JetFunction : End Class
    <SqliteFunction(Name:="DateDiff", Arguments:=3, FuncType:=FunctionType.Scalar)> Friend Class JetDateDiff : Inherits JetFunction : End Class
    <SqliteFunction(Name:="DateAdd", Arguments:=3, FuncType:=FunctionType.Scalar)> Friend Class JetDateAdd : Inherits JetFunction : End Class
    <SqliteFunction(Name:="Format", Arguments:=2, FuncType:=FunctionType.Scalar)> Friend Class JetFormat : Inherits JetFunction : End Class
    <SqliteFunction(Name:="LeftStr", Arguments:=2, FuncType:=FunctionType.Scalar)> Friend Class JetLeft : Inherits JetFunction : End Class
    <SqliteFunction(Name:="Mid", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class JetMid : Inherits JetFunction : End Class
    <SqliteFunction(Name:="Len", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class JetLen : Inherits JetFunction : End Class
    <SqliteFunction(Name:="Year", Arguments:=1, FuncType:=FunctionType.Scalar)> Friend Class JetYear : Inherits JetFunction : End Class

    ''' <summary>Jet's First(): the value of the first row of the group.</summary>
    <SqliteFunction(Name:="First", Arguments:=1, FuncType:=FunctionType.Aggregate)>
    Friend Class JetFirst
        Inherits SqliteFunction
        Public Overrides Sub [Step](args() As Object, stepNumber As Integer, ByRef contextData As Object)
            If contextData Is Nothing Then contextData = args(0)
        End Sub
        Public Overrides Function Final(contextData As Object) As Object
            Return If(contextData, DBNull.Value)
        End Function
    End Class

End Namespace

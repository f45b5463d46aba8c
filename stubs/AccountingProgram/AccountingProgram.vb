' Stand-in for the accounting program's executable (bmdwin.exe in <finon_valnenex5_verzeichnis>\bin), which the
' automatic booking starts with "/P#UTIL#/stapxtn,00000000,<batch file>" when finon_Autoverbuchen_Methode is EXE. The
' accounting program is a host and is not rebuilt: this one only reads the batch file it is given, names its line
' count on stdout and exits 0; 1 when the call is no batch run or the file can't be read.
Module AccountingProgram
    Function Main(args As String()) As Integer
        Dim p As String() = String.Join(" ", args).Split(","c)
        If p.Length < 3 OrElse Not p(0).EndsWith("stapxtn") OrElse Not IO.File.Exists(p(2)) Then Return 1
        Console.WriteLine(IO.File.ReadAllLines(p(2)).Length & " Zeilen verbucht")
        Return 0
    End Function
End Module

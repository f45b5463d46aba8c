Imports System.Data.OleDb
Imports ICSharpCode.SharpZipLib.Zip

' File, mail, zip, md5 and crypto helpers of module GHFX (ZenvaTor, WelteVo and TallaRio call them).
Partial Public Module GHFX

#Region "Versionen"
    ''' <summary>
    ''' Compares dot-separated parts as integers, left to right, only over myVer's parts. Missing
    ''' parts of cmpVer count as 0, and extra parts of cmpVer are ignored. "2.10" vs "2.9" gives
    ''' "&gt;", and "2.1" vs "2.1.5" gives "=".
    ''' </summary>
    Public Function VerCompare(ByVal myVer As String, ByVal cmpVer As String) As String
        Dim varA() As String = Split(myVer, ".")
        Dim varB() As String = Split(cmpVer, ".")
        Dim iA, iB As Integer
        For i As Integer = 0 To varA.Length - 1
            iA = getInt(varA(i))
            iB = 0
            If varB.Length - 1 >= i Then iB = getInt(varB(i))
            If iA > iB Then Return ">"
            If iA < iB Then Return "<"
        Next
        Return "="
    End Function

    ''' <summary>
    ''' Returns the file name of the running program from its first underscore onward, underscore
    ''' included, e.g. "ZenvaTor_A1" gives "_A1". Service and process names append this suffix, so
    ''' parallel installs stay apart.
    ''' </summary>
    Public Function getASPExt() As String
        Dim asm = If(System.Reflection.Assembly.GetEntryAssembly(), System.Reflection.Assembly.GetExecutingAssembly())
        Dim filename = IO.Path.GetFileNameWithoutExtension(asm.Location)
        Dim pos = InStr(filename, "_")
        If pos > 0 Then Return Mid(filename, pos)
        Return ""
    End Function

    Public Function GetDotNetVersions() As String
        Dim v As String = "CLR " & Environment.Version.ToString
        Dim mono = Type.GetType("Mono.Runtime")
        If mono IsNot Nothing Then v &= ",Mono " & mono.GetMethod("GetDisplayName", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Static).Invoke(Nothing, Nothing)
        Return v.Replace(";", ",")
    End Function

    Public Function makeGB(ByVal bytes) As String
        Return Format(CDbl(bytes) / 1073741824, "0.00") & "GB"
    End Function
#End Region

#Region "Internet"
    ''' <summary>The system proxy (host:port) for "http" or "https", "" when there is none.</summary>
    Public Function getProxy(ByVal scheme As String) As String
        Try
            Dim u As New Uri(scheme & "://www.example.com/")
            Dim pu = Net.WebRequest.GetSystemWebProxy().GetProxy(u)
            If pu Is Nothing OrElse pu = u Then Return ""
            Return pu.Host & ":" & pu.Port
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>True when one of the hosts in sys_internet_ping (separated by ",") answers.</summary>
    Public Function checkPing() As Boolean
        For Each h As String In Split(n2s(sys_internet_ping), ",")
            If Trim(h) <> "" Then
                Try
                    Using p As New Net.NetworkInformation.Ping
                        If p.Send(Trim(h), 3000).Status = Net.NetworkInformation.IPStatus.Success Then Return True
                    End Using
                Catch ex As Exception
                    doLogDbg("Ping " & h & ": " & ex.Message, "PING")
                End Try
            End If
        Next
        doLogDbg("Keine Antwort auf Ping (" & sys_internet_ping & ")!", "PING")
        Return False
    End Function
#End Region

#Region "Mail"
    ''' <summary>
    ''' Sends one mail through class eMail. attach is a file name, an array or a list of them
    ''' (empty entries are skipped). mailfrom defaults to sys_email_absender; copy2from sends a blind
    ''' copy to the sender.
    ''' </summary>
    Public Function sendMail(ByVal mailto As String, ByVal subject As String, ByVal body As String, Optional ByVal attach As Object = "", Optional ByVal isHTML As Boolean = False, Optional ByVal mailfrom As String = "", Optional ByVal copy2from As Boolean = False) As Boolean
        Try
            Dim m As New eMail
            m.mail_from = If(Trim(mailfrom) <> "", mailfrom, sys_email_absender)
            m.mail_to = n2s(mailto)
            m.mail_subject = subject
            m.mail_body = body
            m.Message.IsBodyHtml = isHTML
            If copy2from Then m.Message.Bcc.Add(m.mail_from)
            If TypeOf attach Is String Then
                If attach <> "" Then m.addAttachment(attach)
            ElseIf attach IsNot Nothing Then
                For Each f In attach
                    If n2s(f) <> "" Then m.addAttachment(f)
                Next
            End If
            Return m.send()
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "Mail")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The addresses of a mail setting for one firm. Entries are separated by ";"; an entry
    ''' "FirmenNr:address" holds for that firm only, one without ":" for all. The firm's own entries
    ''' win over the general ones.
    ''' </summary>
    Public Function getFirmaEMailStr(ByVal setting As String, Optional ByVal firma As Object = "") As String
        Dim allg As String = "", fa As String = ""
        For Each e As String In Split(n2s(setting), ";")
            Dim p = InStr(e, ":")
            If p = 0 Then
                If Trim(e) <> "" Then allg &= ";" & Trim(e)
            ElseIf Trim(Left(e, p - 1)) = Trim(n2s(firma)) Then
                fa &= ";" & Trim(Mid(e, p + 1))
            End If
        Next
        Return Mid(If(fa <> "", fa, allg), 2)
    End Function

    ''' <summary>
    ''' The fallback addresses set for a tax number in zu_StNr_rueckfall_email
    ''' ("eMail1:StNr1,StNr2;eMail2:StNr3"); tax numbers compare by their digits. "" when none.
    ''' </summary>
    Public Function getStNreMail(ByVal stnr As Object) As String
        Dim nr = RegularExpressions.Regex.Replace(n2s(stnr), "\D", "")
        Dim res As String = ""
        If nr = "" Then Return ""
        For Each e As String In Split(n2s(zu_StNr_rueckfall_email), ";")
            Dim p = InStr(e, ":")
            If p > 0 Then
                For Each s As String In Split(Mid(e, p + 1), ",")
                    If RegularExpressions.Regex.Replace(s, "\D", "") = nr Then res &= ";" & Trim(Left(e, p - 1))
                Next
            End If
        Next
        Return Mid(res, 2)
    End Function
#End Region

#Region "Dateien"
    Public Sub saveDoc(ByVal doc As Object, ByVal fname As String)
        Try
            File.WriteAllText(fname, n2s(doc))
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message & " (" & fname & ")", "saveDoc")
        End Try
    End Sub

    Public Function saveB64file(ByVal b64 As String, ByVal fname As String) As Boolean
        Try
            File.WriteAllBytes(fname, Convert.FromBase64String(b64))
            Return True
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message & " (" & fname & ")", "saveB64file")
            Return False
        End Try
    End Function

    Public Function getFileTXT(ByVal fname As String, Optional ByVal ansi As Boolean = False) As String
        Try
            If ansi Then Return File.ReadAllText(fname, Encoding.GetEncoding("Windows-1252"))
            Return File.ReadAllText(fname)
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message & " (" & fname & ")", "getFileTXT")
            Return ""
        End Try
    End Function

    Public Function fileexists(ByVal fname As String) As Boolean
        Return File.Exists(fname)
    End Function

    Public Function delfile(ByVal fname As String) As Boolean
        Try
            If File.Exists(fname) Then File.Delete(fname)
            Return True
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message & " (" & fname & ")", "delfile")
            Return False
        End Try
    End Function

    ''' <summary>Copies over an existing target and creates its folder. A failure throws.</summary>
    Public Sub copyFile(ByVal src As String, ByVal dest As String)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(dest))
        File.Copy(src, dest, True)
    End Sub

    ''' <summary>Deletes every file of the folder and its sub-folders (CUSDF.cleanupOldFiles with delAll).</summary>
    Public Sub emptyDir(ByVal folder As String)
        cleanupOldFiles(0, folder, "", True, "", True)
    End Sub

    ''' <summary>The trimmed path without a trailing separator (a drive root keeps its "\").</summary>
    Public Function getPath(ByVal fpath As Object) As String
        Dim s = Trim(n2s(fpath))
        If s.Length > 1 AndAlso (s.EndsWith("\") Or s.EndsWith("/")) AndAlso Not s.EndsWith(":\") Then s = s.Substring(0, s.Length - 1)
        Return s
    End Function

    Public Function pathCombine(ByVal p1 As String, ByVal p2 As String) As String
        Return getPath(getPath(p1) & "\" & Trim(n2s(p2)).TrimStart("\"c, "/"c))
    End Function

    ''' <summary>Replaces the characters a Windows file name cannot hold by "_".</summary>
    Public Function saveFilename(ByVal fname As String) As String
        Dim s = n2s(fname)
        For Each c As Char In "\/:*?""<>|"
            s = s.Replace(c, "_"c)
        Next
        Return s
    End Function

    ''' <summary>
    ''' Fills a file name pattern with the period von/bis (ddMMyyyy): %att, %amm, %ajjjj, %ajj for
    ''' von and %btt, %bmm, %bjjjj, %bjj for bis.
    ''' </summary>
    Public Function resolveFilename(ByVal pattern As String, ByVal von As String, ByVal bis As String) As String
        Dim s = n2s(pattern)
        For Each pd In {New String() {"a", n2s(von)}, New String() {"b", n2s(bis)}}
            s = s.Replace("%" & pd(0) & "tt", Mid(pd(1), 1, 2)).Replace("%" & pd(0) & "mm", Mid(pd(1), 3, 2))
            s = s.Replace("%" & pd(0) & "jjjj", Mid(pd(1), 5, 4)).Replace("%" & pd(0) & "jj", Mid(pd(1), 7, 2))
        Next
        Return s
    End Function

    ''' <summary>"PDF", "ZIP", "HTML", "XML" from the start of the file, "" otherwise.</summary>
    Public Function getFileType(ByVal fname As String) As String
        Try
            Dim b(1023) As Byte, n As Integer
            Using fs = File.OpenRead(fname)
                n = fs.Read(b, 0, b.Length)
            End Using
            Dim s = Encoding.UTF8.GetString(b, 0, n).TrimStart(ChrW(&HFEFF), " "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab).ToLower
            If s.StartsWith("%pdf") Then Return "PDF"
            If s.StartsWith("pk") Then Return "ZIP"
            If s.Contains("<html") Or s.Contains("<!doctype html") Then Return "HTML"
            If s.StartsWith("<") Then Return "XML"
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message & " (" & fname & ")", "getFileType")
        End Try
        Return ""
    End Function

    ''' <summary>Names (without folder) of the files in fpath ending in ext and starting with prefix, sorted.</summary>
    Public Function getFileArray(ByVal fpath As String, ByVal ext As String, Optional ByVal prefix As String = "") As ArrayList
        Dim res As New ArrayList
        If Directory.Exists(fpath) Then
            For Each f In Directory.GetFiles(fpath)
                Dim n = IO.Path.GetFileName(f)
                If n.EndsWith(ext, StringComparison.OrdinalIgnoreCase) And n.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then res.Add(n)
            Next
        End If
        res.Sort()
        Return res
    End Function

    Public Function fileLineCount(ByVal fname As String) As Integer
        Return File.ReadLines(fname).Count
    End Function

    ''' <summary>True when the file exists and cannot be opened exclusively.</summary>
    Public Function FileIsLocked(ByVal fname As String) As Boolean
        If Not File.Exists(fname) Then Return False
        Try
            Using fs As New FileStream(fname, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    Public Function fileisopen(ByVal fname As String) As Boolean
        Return FileIsLocked(fname)
    End Function

    ''' <summary>Makes sure the temp folder of the install folder exists after an update.</summary>
    Public Sub fixTempASP(ByVal ghostpath As String)
        checkDir(ghostpath & "\temp\")
    End Sub

    ''' <summary>Runs a program with arguments and waits for it; True when it ends with exit code 0.</summary>
    Public Function exeProcess(ByVal exe As String, ByVal args As String) As Boolean
        Try
            ' Mono splits the argument text as a shell does, where a backslash escapes: the paths' backslashes are doubled.
            Using p = Process.Start(New ProcessStartInfo(exe, If(IO.Path.DirectorySeparatorChar = "\"c, args, args.Replace("\", "\\"))) With {.UseShellExecute = False})
                p.WaitForExit()
                doLogDbg(exe & " beendet mit Code " & p.ExitCode, "exeProcess")
                Return p.ExitCode = 0
            End Using
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message & " (" & exe & ")", "exeProcess")
            Return False
        End Try
    End Function

    Public Function prettyXML(ByVal xml As String) As String
        Try
            Dim d As New System.Xml.XmlDocument
            d.LoadXml(xml)
            Dim sb As New StringBuilder
            Using w = System.Xml.XmlWriter.Create(sb, New System.Xml.XmlWriterSettings With {.Indent = True, .NewLineChars = vbCrLf})
                d.Save(w)
            End Using
            Return sb.ToString
        Catch ex As Exception
            Return xml
        End Try
    End Function

    ''' <summary>
    ''' Merges PDF files into outfile. A non-empty cover text (HTML) comes first as a page of its own.
    ''' </summary>
    Public Function mergePDF(ByVal files As Object, ByVal outfile As String, Optional ByVal cover As String = "") As Boolean
        Try
            Dim docs As New List(Of Byte())
            If n2s(cover) <> "" Then
                Dim tmp = IO.Path.GetTempFileName()
                Call New PDF().ConvertHtmlToFile("<html><body>" & cover & "</body></html>", "", tmp)
                docs.Add(File.ReadAllBytes(tmp))
                File.Delete(tmp)
            End If
            For Each f In files
                If n2s(f) <> "" Then docs.Add(File.ReadAllBytes(f))
            Next
            File.WriteAllBytes(outfile, UglyToad.PdfPig.Writer.PdfMerger.Merge(docs))
            Return True
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message & " (" & outfile & ")", "mergePDF")
            Return False
        End Try
    End Function
#End Region

#Region "ZIP"
    ''' <summary>Zips the files of a folder (with sub-folders); days &gt; 0 takes only files changed in the last days.</summary>
    Public Sub zipdir(ByVal folder As String, ByVal zipfile As String, Optional ByVal days As Integer = 0)
        Dim di As New DirectoryInfo(folder)
        Using zs As New ZipOutputStream(File.Create(zipfile))
            zs.SetLevel(9)
            For Each fi In di.GetFiles("*", SearchOption.AllDirectories)
                If (days <= 0 OrElse fi.LastWriteTime >= Now.AddDays(-days)) And fi.FullName <> New FileInfo(zipfile).FullName Then
                    zs.PutNextEntry(New ZipEntry(fi.FullName.Substring(di.FullName.Length).TrimStart("/"c, "\"c).Replace("\", "/")) With {.DateTime = fi.LastWriteTime})
                    Using fs As New FileStream(fi.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                        fs.CopyTo(zs)
                    End Using
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Extracts zipfile into dest (keeping its folders). prefix goes before each file name; files
    ''' receives the entry names without it. Existing files are kept unless overwrite is set.
    ''' Returns the number of files extracted, 0 on any error.
    ''' </summary>
    Public Function unzip(ByVal zipfile As String, ByVal dest As String, ByVal overwrite As Boolean, Optional ByVal prefix As String = "", Optional ByRef files As ArrayList = Nothing, Optional ByVal pw As String = "") As Integer
        Dim cnt As Integer = 0
        If files IsNot Nothing Then files.Clear()
        If Not (dest.EndsWith("\") Or dest.EndsWith("/")) Then dest &= "\"
        Try
            Using zf As New ZipFile(zipfile)
                If n2s(pw) <> "" Then zf.Password = pw
                For Each ze As ZipEntry In zf
                    If ze.IsFile Then
                        Dim p = ze.Name.LastIndexOf("/"c) + 1
                        Dim target = dest & ze.Name.Substring(0, p) & prefix & ze.Name.Substring(p)
                        If overwrite Or Not File.Exists(target) Then
                            Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
                            Using zin = zf.GetInputStream(ze), fs = File.Create(target)
                                zin.CopyTo(fs)
                            End Using
                            If files IsNot Nothing Then files.Add(ze.Name)
                            cnt += 1
                        End If
                    End If
                Next
            End Using
            Return cnt
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message & " (" & zipfile & ")", "UnZIP")
            Return 0
        End Try
    End Function
#End Region

#Region "MD5"
    Public Function getMD5(ByVal s As Object) As String
        Using md5 = System.Security.Cryptography.MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(n2s(s)))).Replace("-", "").ToLower
        End Using
    End Function

    ''' <summary>
    ''' True when the md5 of data was saved under typ within the last days; otherwise saves it
    ''' (now) and returns False.
    ''' </summary>
    Public Function checkSaveMD5(ByVal typ As String, ByVal data As Object, ByVal days As Integer) As Boolean
        Dim h = getMD5(data)
        Try
            If md5SQL("select typ from savedmd5 where(typ=? and md5=? and dt>DateAdd('d',?,Now()));", typ, h, -days) Then Return True
            md5SQL("delete from savedmd5 where(typ=? and md5=?);", typ, h)
            md5SQL("insert into savedmd5 (typ,md5,dt) values(?,?,Now());", typ, h)
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "Datenbank")
        End Try
        Return False
    End Function

    ''' <summary>True when the md5 of id is saved under typ; with save it is saved first.</summary>
    Public Function checkBeschMD5(ByVal typ As String, ByVal id As Object, ByVal save As Boolean) As Boolean
        Dim h = getMD5(id)
        Try
            If md5SQL("select typ from savedmd5 where(typ=? and md5=?);", typ, h) Then Return True
            If save Then Return md5SQL("insert into savedmd5 (typ,md5,dt) values(?,?,Now());", typ, h)
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "Datenbank")
        End Try
        Return False
    End Function

    ' Runs sql with vals for its ? marks: a select gives True when it finds a row, else True when a row changed.
    Private Function md5SQL(ByVal sql As String, ByVal ParamArray vals() As Object) As Boolean
        Using con As New OleDbConnection(dbGHOST.connectionString)
            con.Open()
            Using cmd As New OleDbCommand(sql, con)
                For Each v In vals
                    cmd.Parameters.AddWithValue("?", v)
                Next
                If sql.StartsWith("select") Then
                    Using r = cmd.ExecuteReader()
                        Return r.Read()
                    End Using
                End If
                Return cmd.ExecuteNonQuery() > 0
            End Using
        End Using
    End Function
#End Region

#Region "Verschlüsselung"
    ''' <summary>Encrypts with the system key (minCrypt, hex): finonlogins columns, update server data.</summary>
    Public Function encrypt(ByVal s As Object) As String
        Return minCrypt(n2s(s), True)
    End Function

    Public Function decrypt(ByVal s As Object) As String
        Return minCrypt(n2s(s), False)
    End Function

    Public Function tob64s(ByVal s As Object) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(n2s(s)))
    End Function

    ' AES-256-CBC, key = SHA-256 of the key text, the 16-byte IV before the cipher text.
    Public Function AESDecryptBytes(ByVal data As Byte(), ByVal key As String) As String
        Using a = System.Security.Cryptography.Aes.Create(), sha = System.Security.Cryptography.SHA256.Create()
            a.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key))
            Dim iv(15) As Byte
            Array.Copy(data, iv, 16)
            a.IV = iv
            Using d = a.CreateDecryptor()
                Return Encoding.UTF8.GetString(d.TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Decrypts a credential the accounting server hands out: crypt99 hex keyed with the NTCS login
    ''' password (valnenexEncrypt is the other half). Nothing when it does not decrypt.
    ''' </summary>
    Public Function bmdecrypt(ByVal s As Object) As String
        If n2s(s) = "" Then Return ""
        Try
            Return crypt.decrypt99(n2s(s), sys_NTCS_Kennwort, True)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Decrypts s like bmdecrypt; a value that does not decrypt is taken as plain text.</summary>
    Public Function bmdecryptifnot(ByVal s As String, ByVal fld As String) As String
        Dim r As String = bmdecrypt(s)
        If r IsNot Nothing Then Return r
        doLogDbg(fld & " ist nicht verschlüsselt.", "SVS")
        Return s
    End Function

    Public Function valnenexEncrypt(ByVal s As String) As String
        Dim r As Object = ""
        Try
            crypt.crypt99(n2s(s), sys_NTCS_Kennwort, r, True)
        Catch ex As Exception
            doLogErr("Exception:" & ex.Message, "valnenexEncrypt")
        End Try
        Return r
    End Function
#End Region

End Module

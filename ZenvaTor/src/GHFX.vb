Imports System.Threading
Imports System.DirectoryServices
Imports System.IO
Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports MXImportUtil
Imports System.Net.Mail
Imports System.Web.Mail
Imports System.Security.AccessControl
Imports System.EnterpriseServices
Imports System.Timers
Imports ICSharpCode
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports Newtonsoft
Imports USPSVSHelper
Imports WEBEKUHelper

Imports Cassini.Server
Imports Cassini
Imports System.Management
Imports System.Web
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Drawing.Drawing2D

Partial Module GHFX
    ''' <summary>
    ''' Holds the shared helpers for reversible text scrambling, working-directory and path checks,
    ''' and starting background task runs. minCrypt Xors each character with a repeating character
    ''' of system_crypt_key, writes hex, and prefixes a check value so decoding can reject altered
    ''' input. getRealPath turns a file or folder path into a full folder path, and checkDir builds
    ''' on it to create that folder. A timer handler starts doTaskProcessing only while timerActive
    ''' is True, and each run gets its own appFX and background thread.
    ''' </summary>
    Public taskFX As appFX
    Public TaskThread As System.Threading.Thread
    Public timerActive As Boolean
    Public system_crypt_key As String


    ''' <summary>
    ''' The key is read from system_crypt_key on every call, so it must be set before encrypting and
    ''' must match when decrypting. The key position wraps, so with a three-character key the fourth
    ''' character uses key character 1 again.
    ''' </summary>
    Public Function minCrypt(ByVal xin, ByVal encrypt) 'Einfache Verschlüsselung
        Dim ckey = system_crypt_key
        Dim kpos = 0
        Dim xpos, xcode, ypos, ycode, backcode
        backcode = 0

        Dim tot
        tot = ""
        If xin = "" Then
            minCrypt = ""
        Else
            If encrypt = True Then

                For xpos = 1 To Len(xin)
                    xcode = Mid(xin, xpos, 1)

                    ' Folds each plaintext character into a running check value, which is written
                    ' in front of the output as hex.
                    backcode = Asc(backcode) Xor Asc(xcode)
                    kpos = kpos + 1
                    If kpos > Len(ckey) Then kpos = 1

                    ypos = Mid(ckey, kpos, 1)
                    ycode = toHex(Asc(xcode) Xor Asc(ypos))
                    tot = tot & ycode
                Next
                tot = toHex(backcode) & tot

            Else

                ' Starts at position 3 to skip the two-digit check prefix and reads two hex digits
                ' per character, which assumes toHex gave two digits for each.
                For xpos = 3 To Len(xin) Step 2
                    xcode = Val("&H" & Mid(xin, xpos, 2))
                    kpos = kpos + 1
                    If kpos > Len(ckey) Then kpos = 1

                    ypos = Mid(ckey, kpos, 1)
                    ycode = Chr(xcode Xor Asc(ypos))
                    tot = tot & ycode

                    backcode = Asc(backcode) Xor Asc(ycode)

                Next

                ' The check value is recomputed from the decoded text, and a mismatch returns an
                ' empty string instead of wrong plaintext.
                If Val("&H" & Mid(xin, 1, 2)) <> backcode Then tot = ""

            End If

            minCrypt = tot
        End If

    End Function
    Public Function setDir(ByVal dir)
        Try
            ' Later relative paths, such as those passed to GetFullPath in getRealPath, resolve
            ' against this directory.
            System.IO.Directory.SetCurrentDirectory(dir)
            setDir = True
        Catch ex As Exception
            setDir = False
        End Try
    End Function
    Public Function isUNC(ByVal fpath As String)
        isUNC = fpath.StartsWith("\\")
    End Function
    Public Function isDrive(ByVal fpath As String)
        ' Any colon counts, so a drive-qualified relative path such as C:data also returns True.
        isDrive = fpath.Contains(":")
    End Function
    Public Function isNetDrive(ByVal dl)
        ' Only the first character is used as the drive letter.
        Dim di As DriveInfo = New DriveInfo(Left(dl, 1))
        If di.DriveType = DriveType.Network Then
            isNetDrive = True
        Else
            isNetDrive = False
        End If
    End Function

    Public Function getRealPath(ByVal fnpath As String) As String
        Dim dir As String
        If Convert.IsDBNull(fnpath) Or fnpath = "" Then
            getRealPath = ""
        Else

            dir = fnpath
            ' A bare drive such as D: becomes D:\, so it is treated as that drive's root and not
            ' its current directory.
            If dir.EndsWith(":") Then dir = dir & "\"
            Try

                ' A path with an extension is taken as a file, so D:\data\file.txt gives D:\data.
                If System.IO.Path.GetExtension(dir) <> "" Then
                    getRealPath = System.IO.Path.GetDirectoryName(dir)
                Else
                    ' Drops one trailing backslash except at a drive root, so D:\data\ becomes
                    ' D:\data while D:\ stays as it is.
                    If dir.EndsWith(":\") = False And dir.EndsWith("\") Then
                        dir = dir.Substring(0, dir.Length - 1)
                    End If
                    getRealPath = System.IO.Path.GetFullPath(dir)
                End If

            Catch ex As Exception
                doLogErr("Exception:" + ex.Message, "", False, "Debug")
                If dir <> "" Then
                    doLogDbg("Pfad:" + dir, "", "Debug", False)
                End If

                getRealPath = ""

            End Try
        End If
    End Function

    Public Function checkDir(ByVal TP As String) As Boolean
        Dim rTP As String = getRealPath(TP)
        If rTP = "" Then
            checkDir = False

        Else
            Try
                ' Passing the file path through getRealPath first means the parent folder is
                ' created. CreateDirectory does not fail if the folder already exists.
                checkDir = System.IO.Directory.CreateDirectory(rTP).Exists
            Catch ex As Exception
                doLogErr("Exception:" + ex.Message, "", False, "Debug")
                If rTP <> "" Then
                    doLogDbg("Pfad:" + rTP, "", "Debug", False)
                End If
                checkDir = False
            End Try
        End If
    End Function

    Private Sub TimerTasks_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs)
        If (timerActive = True) Then
            doTaskProcessing()
        End If
    End Sub

    Public Sub doTaskProcessing()

        Dim newThread As System.Threading.ThreadStart

        ' Each run replaces taskFX and TaskThread, so these fields only refer to the latest run.
        taskFX = New appFX()

        Try
            newThread = New System.Threading.ThreadStart(AddressOf taskFX.processTasks)
            TaskThread = New System.Threading.Thread(newThread)

            ' A background thread does not keep the process alive when it exits.
            TaskThread.IsBackground = True
            TaskThread.Priority = System.Threading.ThreadPriority.Normal
            TaskThread.Start()

        Catch ex As Exception
            doLogErr("Exception:" + ex.Message, "", True, "Debug")
        End Try

    End Sub

End Module

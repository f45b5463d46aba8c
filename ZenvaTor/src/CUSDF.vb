' Deletes files in a directory tree that pass an age, extension and name-prefix filter.
' cleanupOldFiles stores the filter in module fields, then walks each subdirectory depth-first,
' cleaning children before their parent, and cleans the root's own files last. Deletions are
' counted in cntold for the closing debug log. Only files are removed, never directories.
Imports System.Data.SqlClient
Imports System.IO
Module CUSDF
	''' <summary>
	''' Reset on every cleanupOldFiles call, so the logged count covers only that run.
	''' </summary>
	Private cntold As Long = 0
	Private delDays As Long
	Private delExt As String
	Private delPrefix As String
	Private cleanAll As Boolean = False
	Public Sub cleanupOldFiles(ByVal DaysOld As Long, ByVal strFilepath As String, Optional ByVal ext As String = "", Optional ByVal nolog As Boolean = False, Optional ByVal prefix As String = "", Optional ByVal delAll As Boolean = False)
		cntold = 0
		delDays = DaysOld
		delExt = ext
		delPrefix = prefix
		cleanAll = delAll
		' The fields above must be set before traversal starts, because CleanAllFilesInDirectory
		' reads the filter only from them.
		Dim dir As DirectoryInfo = New DirectoryInfo(strFilepath)
		If (dir.Exists) Then
			For Each di As DirectoryInfo In dir.GetDirectories()
				TraverseDirectory(di)
			Next di
			CleanAllFilesInDirectory(dir)
			If nolog = False Then
				doLogDbg(CStr(cntold) + " alte Dateien aus Verzeichnis '" + strFilepath + "' (und Unterverzeichnissen) entfernt.", "SYSTEM", "Debug", False)
			End If
		End If

	End Sub
	Private Sub TraverseDirectory(ByVal di As DirectoryInfo)

		For Each diChild As DirectoryInfo In di.GetDirectories

			TraverseDirectory(diChild)

		Next diChild

		CleanAllFilesInDirectory(di)

	End Sub 'TraverseDirectory

	Private Sub CleanAllFilesInDirectory(ByVal DirectoryToClean As DirectoryInfo)


		For Each fi As FileInfo In DirectoryToClean.GetFiles

			' With DaysOld 7, a file written eight days ago is deleted and one written six days
			' ago is kept, and delAll skips the age test. Extensions compare case-insensitively
			' and include the dot, so ext ".LOG" matches "a.log".
			If (cleanAll Or fi.LastWriteTime < Now.Subtract(New TimeSpan(delDays, 0, 0, 0))) And (fi.Extension.ToLower = delExt.ToLower Or delExt = "") And (fi.Name.SubStr(0, delPrefix.Length) = delPrefix Or delPrefix = "") Then
				Try
					fi.Delete()
					cntold += 1
				Catch ex As Exception
					doLogErr("Exception:" + ex.Message, "", False, "Debug")
				End Try
			End If
		Next fi
	End Sub 'CleanAllFilesInDirectory

End Module

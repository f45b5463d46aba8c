''' <summary>
''' Plain data containers with public fields and no behaviour: licence counts, flags and version
''' strings, proxy settings, and pairings of FirmenNr with FAStNr or ArchivNr.
''' </summary>
Public Class GhostLicenceInfo
    Public CustomerNumber As Integer
    Public DBLicenceCount As Integer
    Public LicenceCount As Integer
    Public ActiveLicences As String
    ''' <summary>
    ''' The three licence flags start as False, so a new instance reports nothing licensed until a
    ''' caller sets them.
    ''' </summary>
    Public IsPackageLicenced As Boolean = False
    Public IsGhostLicenced As Boolean = False
    Public IsSVSLicenced As Boolean = False
    Public Version As String
    Public DBVersion As String
    Public NTCSSOAPVersion As String
End Class

Public Class ProxyDetails
    Public urlport As String
    Public authuser As String
    Public authpass As String
    Public authdomain As String
End Class

Public Class FirmaFAStNr
    Public FirmenNr As Long
    Public FAStNr As String
End Class

Public Class FirmaArchiv
    Public FirmenNr As Long
    Public ArchivNr As Long
End Class

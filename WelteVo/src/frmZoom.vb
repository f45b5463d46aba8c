''' <summary>
''' Declares a class that has no members or code of its own.
''' </summary>
Public Class frmZoom

End Class

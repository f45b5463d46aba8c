''' <summary>The options of a select box (Internet.getSelectOptions); selectedID is the index of the
''' option marked selected, else 0, and -1 when there are no options.</summary>
Public Class OptionList
    Public Class Entry
        Public Value As String
        Public Text As String
    End Class

    Public Options As New List(Of Entry)
    Public selectedID As Long = -1

    Public ReadOnly Property count As Integer
        Get
            Return Options.Count
        End Get
    End Property

    Public ReadOnly Property selectedValue As String
        Get
            Return If(selectedID < 0, "", Options(CInt(selectedID)).Value)
        End Get
    End Property

    Public ReadOnly Property selectedText As String
        Get
            Return If(selectedID < 0, "", Options(CInt(selectedID)).Text)
        End Get
    End Property
End Class

Namespace Tiny.UDP
    ''' <summary>
    ''' Represents an exception that is thrown when an invalid encoding is applied to a client
    ''' </summary>
    ''' <remarks></remarks>
    Public Class BadEncodingException
        Inherits Exception

        Public Sub New()
            MyBase.New("The encoding type selected is not valid.")
        End Sub

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    ''' <summary>
    ''' Represents an exception that is thrown when an invalid protocol opertation is applied
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ProtocolNotSupportedException
        Inherits Exception

        Public Sub New()
            MyBase.New("The protocol selected is not supported.")
        End Sub

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class
End Namespace

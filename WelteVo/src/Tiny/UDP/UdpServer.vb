' Declares two exception types, one for an invalid encoding choice and one for an unsupported
' protocol, each with a fixed default message or a caller-supplied message.
Namespace Tiny.UDP

    Public Class BadEncodingException
        Inherits Exception

        Public Sub New()
            MyBase.New("The encoding type selected is not valid.")
        End Sub

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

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

Imports System.Net
Imports System.Net.Sockets

Namespace Tiny.UDP
    ''' <summary>
    ''' Sends text messages as datagrams to ClientAddress:ClientPort, encoded as Encode says (the web
    ''' service and the admin program send their messages to the service's message port this way).
    ''' </summary>
    Public Class TinyServer
        Implements IDisposable

        ''' <summary>
        ''' Any value other than Udp makes SendMessage throw before anything is encoded or sent.
        ''' </summary>
        Public Property Protocol As ProtocolType = ProtocolType.Udp
        Public Property ClientAddress As IPAddress = IPAddress.Loopback
        Public Property ClientPort As Integer
        Public Property Encode As EncodingType = EncodingType.Default
        Private client As UdpClient

        Public Sub SendMessage(ByVal message As String)
            If Protocol <> ProtocolType.Udp Then Throw New ProtocolNotSupportedException()
            Dim data As Byte() = getEncoding().GetBytes(message)
            ' The socket is created on the first send and reused after that. Dispose clears the
            ' field, so a send after Dispose opens a new socket.
            If client Is Nothing Then client = New UdpClient()
            ' Each call sends the whole encoded message as one datagram. Address and port are read
            ' on every call, so a change applies to the next send.
            client.Send(data, data.Length, New IPEndPoint(ClientAddress, ClientPort))
        End Sub

        Private Function getEncoding() As System.Text.Encoding
            Select Case Encode
                Case EncodingType.Default : Return System.Text.Encoding.Default
                Case EncodingType.ASCII : Return System.Text.Encoding.ASCII
                Case EncodingType.Unicode : Return System.Text.Encoding.Unicode
                Case EncodingType.UTF7 : Return System.Text.Encoding.UTF7
                Case EncodingType.UTF8 : Return System.Text.Encoding.UTF8
            End Select
            ' Reached only when Encode holds a value that none of the five cases above handles.
            Throw New BadEncodingException()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If client IsNot Nothing Then client.Close()
            client = Nothing
        End Sub
    End Class
End Namespace

' Stand-in for the outside Tiny UDP library: only the members that F4SMGet calls, sending and
' receiving over real UDP sockets.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace UDP

    Public Enum EncodingType
        Ascii
    End Enum

    ''' <summary>
    ''' Sends text as one datagram to ClientAddress:ClientPort.
    ''' </summary>
    Public Class TinyServer
        Public Protocol As ProtocolType
        Public ClientAddress As IPAddress
        Public ClientPort As Integer
        Public Encode As EncodingType

        Public Sub SendMessage(ByVal text As String)
            Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
            Using socket As New UdpClient(ClientAddress.AddressFamily)
                socket.Send(bytes, bytes.Length, New IPEndPoint(ClientAddress, ClientPort))
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Listens on ClientPort from Start to Stop; each datagram sets Message and raises AfterReceive.
    ''' </summary>
    Public Class TinyClient
        Public Protocol As ProtocolType
        Public ClientPort As Integer
        Public Encode As EncodingType
        Public Message As String
        Public Event AfterReceive(ByVal sender As Object, ByVal e As EventArgs)

        Private listener As UdpClient

        Public Sub Start()
            listener = New UdpClient(ClientPort)
            Dim receiver As New Thread(AddressOf Receive)
            receiver.IsBackground = True
            receiver.Start(listener)
        End Sub

        Private Sub Receive(ByVal socket As UdpClient)
            Dim from As IPEndPoint = Nothing
            Try
                Do
                    Message = Encoding.ASCII.GetString(socket.Receive(from))
                    RaiseEvent AfterReceive(Me, EventArgs.Empty)
                Loop
            Catch ex As ObjectDisposedException
                ' Stop closed the socket.
            Catch ex As SocketException
                ' Stop closed the socket.
            End Try
        End Sub

        Public Sub [Stop]()
            listener.Close()
        End Sub
    End Class

End Namespace

Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

Public Class UdpTests

    Private Shared Function FreePort() As Integer
        Using probe As New UdpClient(0)
            Return CType(probe.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    Private Shared Function WaitFor(ByVal f4 As F4SM.F4SMGet, ByVal text As String) As Object
        For i As Integer = 1 To 100
            If f4.ClientGetLastData() = text Then Exit For
            Thread.Sleep(20)
        Next
        Return f4.ClientGetLastData()
    End Function

    <Fact>
    Public Sub SendDataSendsAsciiDatagram()
        Using listener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            listener.Client.ReceiveTimeout = 5000
            Dim port As Integer = CType(listener.Client.LocalEndPoint, IPEndPoint).Port
            Dim from As IPEndPoint = Nothing

            Call New F4SM.F4SMGet().SendData("127.0.0.1", port, "hello")

            Assert.Equal("hello", Encoding.ASCII.GetString(listener.Receive(from)))
        End Using
    End Sub

    <Fact>
    Public Sub SendDataRejectsServerIPThatIsNoAddress()
        Assert.Throws(Of FormatException)(Sub() Call New F4SM.F4SMGet().SendData("no-address", 9, "x"))
    End Sub

    <Fact>
    Public Sub ClientKeepsNewestDataUntilDisconnected()
        Dim f4 As New F4SM.F4SMGet
        Dim port As Integer = FreePort()
        f4.ClientConnect(port)
        Assert.Null(f4.ClientGetLastData())

        f4.SendData("127.0.0.1", port, "first")
        Assert.Equal("first", WaitFor(f4, "first"))
        f4.SendData("127.0.0.1", port, "second")
        Assert.Equal("second", WaitFor(f4, "second"))

        f4.ClientDisconnect()
        f4.SendData("127.0.0.1", port, "late")
        Assert.Equal("second", WaitFor(f4, "late"))
    End Sub

End Class

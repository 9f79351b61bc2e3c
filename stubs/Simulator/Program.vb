' Stand-in for the flight simulator: writes the numbers given on its command line into the shared
' memory area FalconSharedMemoryArea (on Linux /dev/shm/FalconSharedMemoryArea), in the order of
' F4SMGet.FlightData's fields: 27 Singles, then lightBits as an Integer. Fields not given are 0.
Imports System.IO

Public Module Program

    Public Sub Main(ByVal args As String())
        Using area As New BinaryWriter(File.Create("/dev/shm/FalconSharedMemoryArea"))
            For i As Integer = 0 To 26
                area.Write(CSng(If(i < args.Length, Val(args(i)), 0)))
            Next
            area.Write(CInt(If(args.Length > 27, Val(args(27)), 0)))
        End Using
    End Sub

End Module

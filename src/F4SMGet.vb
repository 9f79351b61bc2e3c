' Reads a block of flight values from a named shared-memory area into a sequential-layout class,
' and sends and receives ASCII text over UDP through the Tiny library. RefreshData opens the
' mapping read-only, maps a view, copies its bytes into the one FD instance, then unmaps and
' closes, so callers read FD's properties after each refresh. SendData builds a new sender on
' every call. ClientConnect must run before ClientDisconnect, and each message the client receives
' overwrites lastMessageReceived, which ClientGetLastData returns.
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports Tiny
Public Class F4SMGet

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on ClientDataArrival attaches to whichever
    ''' instance is assigned here; it stays Nothing until ClientConnect runs.
    ''' </summary>
    Private WithEvents client As Tiny.UDP.TinyClient

    'Create a Structure For the Data we expect.
    <StructLayout(LayoutKind.Sequential)> _
    Public Class FlightData
        'f4_x
        Private x As Single
        'f4_y
        Private y As Single
        'f4_z
        Private z As Single
        'f4_xDot
        Private xDot As Single
        'f4_yDot
        Private yDot As Single
        'f4_zDot
        Private zDot As Single
        'f4_Alpha
        Private alpha As Single
        'f4_Beta
        Private beta As Single
        'f4_Gamma
        Private gamma As Single
        'f4_Pitch
        Private pitch As Single
        'f4_Roll
        Private roll As Single
        'f4_yaw
        Private yaw As Single
        'f4_Mach
        Private mach As Single
        'f4_kias
        Private kias As Single
        'f4_vt
        Private vt As Single
        'f4_gs
        Private gs As Single
        'f4_windOffset
        Private windOffset As Single
        'f4_nozzlePos
        Private nozzlePos As Single
        'f4_internalFuel
        Private internalFuel As Single
        'f4_externalFuel
        Private externalFuel As Single
        'f4_fuelFlow
        Private fuelFlow As Single
        'f4_rpm
        Private rpm As Single
        'f4_ftit
        Private ftit As Single
        'f4_gearPos
        Private gearPos As Single
        'f4_speedbrake
        Private speedBrake As Single
        'f4_epuFuel
        Private epuFuel As Single
        'f4_oilPressure
        Private oilPressure As Single
        'f4_lightbits
        Private lightBits As Integer

        'Rel (Real-World) Values
        Public ReadOnly Property f4_x() As Single
            Get
                ' Only x and y are scaled; a raw x of 10000 gives 1 * 6.077 = 6.077, and 50000
                ' gives 5 * 6.077 = 30.385.
                Return CSng((x / 10000) * 6.077)
            End Get
        End Property
        Public ReadOnly Property f4_y() As Single
            Get
                ' Same scaling as f4_x: a raw y of 20000 gives 2 * 6.077 = 12.154.
                Return CSng((y / 10000) * 6.077)
            End Get
        End Property
        Public ReadOnly Property f4_z() As Single
            Get
                ' Unlike x and y, z and every property below return the raw marshalled value
                ' unchanged.
                Return z
            End Get
        End Property
        Public ReadOnly Property f4_xDot() As Single
            Get
                Return xDot
            End Get
        End Property
        Public ReadOnly Property f4_yDot() As Single
            Get
                Return yDot
            End Get
        End Property
        Public ReadOnly Property f4_zDot() As Single
            Get
                Return zDot
            End Get
        End Property
        Public ReadOnly Property f4_Alpha() As Single
            Get
                Return alpha
            End Get
        End Property
        Public ReadOnly Property f4_Beta() As Single
            Get
                Return beta
            End Get
        End Property
        Public ReadOnly Property f4_Gamma() As Single
            Get
                Return gamma
            End Get
        End Property
        Public ReadOnly Property f4_Pitch() As Single
            Get
                Return pitch
            End Get
        End Property
        Public ReadOnly Property f4_Roll() As Single
            Get
                Return roll
            End Get
        End Property
        Public ReadOnly Property f4_yaw() As Single
            Get

                Return yaw
            End Get
        End Property
        Public ReadOnly Property f4_Mach() As Single
            Get

                Return mach
            End Get
        End Property
        Public ReadOnly Property f4_kias() As Single
            Get

                Return kias
            End Get
        End Property
        Public ReadOnly Property f4_vt() As Single
            Get

                Return vt
            End Get
        End Property
        Public ReadOnly Property f4_gs() As Single
            Get

                Return gs
            End Get
        End Property
        Public ReadOnly Property f4_windOffset() As Single
            Get

                Return windOffset
            End Get
        End Property
        Public ReadOnly Property f4_NozzlePos() As Single
            Get

                Return nozzlePos
            End Get
        End Property
        Public ReadOnly Property f4_internalFuel() As Single
            Get

                Return internalFuel
            End Get
        End Property
        Public ReadOnly Property f4_externalFuel() As Single
            Get

                Return externalFuel
            End Get
        End Property
        Public ReadOnly Property f4_fuelFlow() As Single
            Get

                Return fuelFlow
            End Get
        End Property
        Public ReadOnly Property f4_rpm() As Single
            Get

                Return rpm
            End Get
        End Property
        Public ReadOnly Property f4_ftit() As Single
            Get

                Return ftit
            End Get
        End Property
        Public ReadOnly Property f4_gearPos() As Single
            Get

                Return gearPos
            End Get
        End Property
        Public ReadOnly Property f4_speedbrake() As Single
            Get

                Return speedBrake
            End Get
        End Property
        Public ReadOnly Property f4_epuFuel() As Single
            Get

                Return epuFuel
            End Get
        End Property
        Public ReadOnly Property f4_oilPressure() As Single
            Get

                Return oilPressure
            End Get
        End Property
        ''' <summary>
        ''' PtrToStructure fills the private fields in declaration order: 27 Singles of 4 bytes,
        ''' then this Integer, 112 bytes in all, so only the first 112 bytes of the mapped block are
        ''' read. Reordering, inserting or retyping a field shifts every later value against the
        ''' shared memory.
        ''' </summary>
        Public ReadOnly Property f4_lightbits() As Integer

            Get

                Return lightBits
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One instance is reused: each RefreshData overwrites its fields in place, so any reference a
    ''' caller holds sees the new values. Until the first successful refresh every field is zero.
    ''' </summary>
    Public FD As New F4SMGet.FlightData

#Region "Aliases For Memory Functions"
    ''' <summary>
    ''' The ANSI entry point is used, so the mapping name is passed as an ANSI string.
    ''' </summary>
    Private Declare Function OpenFileMapping Lib "kernel32" Alias "OpenFileMappingA" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal lpName As String) As IntPtr
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Integer
    Private Declare Function MapViewOfFile Lib "kernel32" (ByVal hFileMappingObject As IntPtr, ByVal dwDesiredAccess As Integer, ByVal dwFileOffsetHigh As Integer, ByVal dwFileOffsetLow As Integer, ByVal dwNumberOfBytesToMap As IntPtr) As IntPtr
    Private Declare Function UnmapViewOfFile Lib "kernel32" (ByVal lpBaseAddress As IntPtr) As Integer
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal pDst As Object, ByVal pSrc As String, ByVal ByteLen As Long)
#End Region

    ''' <summary>
    ''' Values of the standard Win32 view access flags; only the read flag is used below.
    ''' </summary>
    Const FILE_MAP_WRITE As Short = &H2
    Const FILE_MAP_READ As Short = &H4 'read-only access
    Dim SharedMemPointer As Long

    Public Sub RefreshData()
        Dim dwDesiredAccess As Integer = FILE_MAP_READ 'read-only access
        Dim bInheritHandle As Integer = 0
        ' Must match exactly the name under which the producing process created the mapping.
        Dim lpName As String = "FalconSharedMemoryArea"

        'Call OpenFileMapping to get the handle of the file map object.
        Dim hMemory As IntPtr = OpenFileMapping(dwDesiredAccess, bInheritHandle, lpName)

        ' When no mapping of that name exists, the handle is zero and the method returns early, so
        ' FD keeps whatever values it held before. After this check the code copies the view into
        ' FD before unmapping it, because the pointer is no longer valid once the view is
        ' unmapped.
        If hMemory = 0 Then
            Exit Sub
        End If

        'Call MapViewOfFile to get a pointer to the shared memory block
        Dim ptr As IntPtr = MapViewOfFile(hMemory, FILE_MAP_READ, 0, 0, 0)


        'Marshal the shared memory pointer into the structure.
        Marshal.PtrToStructure(ptr, FD)

        'Call UnmapViewOfFile to remove current view of the file
        Call UnmapViewOfFile(ptr)

        'Close the file mapping object CloseHandle


        Call CloseHandle(hMemory)

    End Sub

    ''' <summary>
    ''' Data goes out as a single ASCII message to ServerIP and ServerPort. IPAddress.Parse accepts
    ''' only a literal address and throws a FormatException for anything else, such as a host name,
    ''' before anything is sent.
    ''' </summary>
    Public Sub SendData(ByVal ServerIP As String, ByVal ServerPort As Integer, ByVal Data As String)

        Dim server As New Tiny.UDP.TinyServer

        server.Protocol = ProtocolType.Udp
        server.ClientAddress = IPAddress.Parse(ServerIP)
        server.ClientPort = ServerPort
        server.Encode = Tiny.UDP.EncodingType.Ascii
        server.SendMessage(Data)

    End Sub
    ''' <summary>
    ''' Holds only the newest message; several arrivals between two reads leave just the last one.
    ''' </summary>
    Private lastMessageReceived As String

    ''' <summary>
    ''' Each call creates a new client, and assigning it to the WithEvents field moves the
    ''' AfterReceive handler to that instance. Start begins listening on ListenPort.
    ''' </summary>
    Public Sub ClientConnect(ByVal ListenPort As Integer)
        client = New Tiny.UDP.TinyClient
        client.ClientPort = ListenPort
        client.Encode = Tiny.UDP.EncodingType.Ascii
        client.Protocol = Sockets.ProtocolType.Udp
        client.Start()
    End Sub
    ''' <summary>
    ''' Stops only the client that ClientConnect assigned most recently; called before any
    ''' ClientConnect, client is Nothing and a NullReferenceException follows.
    ''' </summary>
    Public Sub ClientDisconnect()
        client.Stop()

    End Sub

    ''' <summary>
    ''' Has no declared return type, so it returns Object; the result is Nothing until the first
    ''' message arrives.
    ''' </summary>
    Public Function ClientGetLastData()
        Return lastMessageReceived
    End Function

    ''' <summary>
    ''' Copies the client's Message into lastMessageReceived on each AfterReceive event, replacing
    ''' the previous text.
    ''' </summary>
    Private Sub ClientDataArrival(ByVal sender As Object, ByVal e As System.EventArgs) Handles client.AfterReceive
        lastMessageReceived = client.Message
    End Sub

End Class

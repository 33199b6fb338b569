' A stand-in for the gang programmer hardware, which these machines do not have. It serves one
' programmer address on a pseudo-terminal, in MPQComm's framing (two length bytes, low first, then
' the packet), and answers each command from what it was sent. A real programmer takes time to
' program a port; this one moves each busy port one step per status request.
Public Class MPQProgrammer

    Const IMAGE_COUNT = 4
    Const SPACE_COUNT = 3

    ' port status codes and programmer status codes, as MPQ_API names them
    Const PSTS_DONE = 0, PSTS_PGM = 1, PSTS_VFY = 2, PSTS_DISABLED = 5
    Const RESP_MISSPARAM = 1, RESP_BADPARAM = 2, RESP_BADCMD = 4, RESP_BUSY = 5, RESP_NOIMAGE = 7

    Public ReadOnly Address As Byte
    ' the slave end's path: the port name that MPQ_API.Open takes
    Public ReadOnly PortName As String
    ' each image's memory spaces (flash 0, EEPROM 1, user 2): address to byte
    Public ReadOnly Memory(IMAGE_COUNT - 1, SPACE_COUNT - 1) As Dictionary(Of UInt32, Byte)
    ' ports 1 to 4 at 0 to 3
    Public ReadOnly Ports() As Byte = {PSTS_DONE, PSTS_DONE, PSTS_DONE, PSTS_DONE}

    Private ReadOnly Master As Integer
    ' kept open so the line outlives the library closing and reopening it
    Private ReadOnly Slave As Integer

    <DllImport("libc")> Private Shared Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function open(ByVal path As String, ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function read(ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function write(ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    End Function

    Const O_RDWR = 2, O_NOCTTY = &H100

    Public Sub New(Optional ByVal Address As Byte = 1)
        Me.Address = Address
        For Image = 0 To IMAGE_COUNT - 1
            For Kind = 0 To SPACE_COUNT - 1
                Memory(Image, Kind) = New Dictionary(Of UInt32, Byte)
            Next
        Next
        Master = posix_openpt(O_RDWR Or O_NOCTTY)
        If Master < 0 OrElse grantpt(Master) <> 0 OrElse unlockpt(Master) <> 0 Then
            Throw New IO.IOException("no pseudo-terminal to be had")
        End If
        PortName = Marshal.PtrToStringAnsi(ptsname(Master))
        Slave = open(PortName, O_RDWR Or O_NOCTTY)
        Dim Server As New Threading.Thread(AddressOf Serve)
        Server.IsBackground = True
        Server.Start()
    End Sub

    ' reads packets off the line and answers those for this address
    Private Sub Serve()
        Dim Received As New List(Of Byte)
        Dim Chunk(4095) As Byte
        Do
            Dim Count As Integer = read(Master, Chunk, Chunk.Length)
            If Count <= 0 Then Exit Do
            Received.AddRange(Chunk.Take(Count))
            Do While Received.Count >= 2
                Dim Length As Integer = Received(0) Or (CInt(Received(1)) << 8)
                If Received.Count < 2 + Length Then Exit Do
                Dim Packet() As Byte = Received.GetRange(2, Length).ToArray()
                Received.RemoveRange(0, 2 + Length)
                If Length > 1 AndAlso Packet(0) = Address Then Send(Answer(Packet))
            Loop
        Loop
    End Sub

    Private Sub Send(ByVal Response() As Byte)
        Dim Framed() As Byte = New Byte() {Response.Length And &HFF, Response.Length >> 8}.Concat(Response).ToArray()
        write(Master, Framed, Framed.Length)
    End Sub

    ' [address, command Or &H80, status, ...]
    Private Function Answer(ByVal Command() As Byte) As Byte()
        Dim Reply As New List(Of Byte) From {Address, Command(1) Or &H80, 0}
        Try
            Select Case Command(1)
                Case &H0 ' firmware revision
                    Reply.AddRange({1, 0})
                Case &HF ' overlay data: image, space, address (4 bytes, low first), length, data
                    Dim Length As Byte = Command(8)
                    If Command(2) >= IMAGE_COUNT OrElse Command(3) >= SPACE_COUNT Then
                        Reply(2) = RESP_BADPARAM
                    ElseIf Command.Length < 9 + Length Then
                        Reply(2) = RESP_MISSPARAM
                    Else
                        Dim Start As UInt32 = BitConverter.ToUInt32(Command, 4)
                        For i = 0 To Length - 1
                            Memory(Command(2), Command(3))(Start + i) = Command(9 + i)
                        Next
                    End If
                Case &H4 ' program: image
                    If Command(2) >= IMAGE_COUNT OrElse Enumerable.Range(0, SPACE_COUNT).All(Function(s) Memory(Command(2), s).Count = 0) Then
                        Reply(2) = RESP_NOIMAGE
                    ElseIf Ports.Any(Function(p) p = PSTS_PGM OrElse p = PSTS_VFY) Then
                        Reply(2) = RESP_BUSY
                    Else
                        For Port = 0 To 3
                            If Ports(Port) <> PSTS_DISABLED Then Ports(Port) = PSTS_PGM
                        Next
                    End If
                Case &H5 ' status, then each busy port moves one step
                    Reply.AddRange(Ports)
                    For Port = 0 To 3
                        If Ports(Port) = PSTS_PGM Then
                            Ports(Port) = PSTS_VFY
                        ElseIf Ports(Port) = PSTS_VFY Then
                            Ports(Port) = PSTS_DONE
                        End If
                    Next
                Case &H7 ' port disable mask
                    For Port = 0 To 3
                        Ports(Port) = If((Command(2) >> Port And 1) = 1, PSTS_DISABLED, PSTS_DONE)
                    Next
                Case Else
                    Reply(2) = RESP_BADCMD
            End Select
        Catch ex As IndexOutOfRangeException ' a packet too short for its command
            Reply(2) = RESP_MISSPARAM
        End Try
        Return Reply.ToArray()
    End Function

    ' dotnet run --project stubs/MPQProgrammer [-- ADDRESS]: prints the port and serves until stopped
    Public Shared Sub Main(ByVal Args() As String)
        Dim Programmer As New MPQProgrammer(If(Args.Length > 0, CByte(Args(0)), 1))
        Console.WriteLine(Programmer.PortName)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Class

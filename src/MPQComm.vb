Namespace Global.MPQComm

    ''' <summary>
    ''' The serial link to the programmer. Each packet, either way, is preceded on the wire by its
    ''' length in two bytes, low byte first.
    ''' </summary>
    Public Class MPQComm

        Const BAUD_RATE = 115200

        ' the port's name, set before Open: /dev/ttyUSB0, or a pseudo-terminal's /dev/pts/N
        Public CommPort As String

        ' raised once for each whole packet received
        Public Event NewResp(ByVal Response() As Byte)

        Private Port As IO.Ports.SerialPort
        ' received bytes not yet making up a whole packet
        Private Received As New List(Of Byte)

        Public Function Open() As UInt32
            Try
                Port = New IO.Ports.SerialPort(CommPort, BAUD_RATE, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
            Catch ex As ArgumentException
                Return MPQ_API.MPQ_API.STS_ILLEGAL_COMM
            End Try
            AddHandler Port.DataReceived, AddressOf Port_DataReceived
            Try
                Port.Open()
            Catch ex As Exception
                Return MPQ_API.MPQ_API.STS_PORTOPENFAIL
            End Try
            Return MPQ_API.MPQ_API.STS_SUCCESS
        End Function

        Public Function Close() As UInt32
            If PortStatus <> 1 Then Return MPQ_API.MPQ_API.STS_PORTCLOSEFAIL
            Try
                Port.Close()
            Catch ex As Exception
                Return MPQ_API.MPQ_API.STS_PORTCLOSEFAIL
            End Try
            Return MPQ_API.MPQ_API.STS_SUCCESS
        End Function

        ' 1 while the port is open, else 0
        Public ReadOnly Property PortStatus As Integer
            Get
                Return If(Port IsNot Nothing AndAlso Port.IsOpen, 1, 0)
            End Get
        End Property

        ' sends the first Length bytes of Command as one packet
        Public Sub PostCommand(ByVal Command() As Byte, ByVal Length As UInt32)
            Dim Packet(Length + 1) As Byte
            Packet(0) = Length And &HFF
            Packet(1) = Length >> 8
            Array.Copy(Command, 0, Packet, 2, Length)
            Port.Write(Packet, 0, Packet.Length)
        End Sub

        ' gathers received bytes until a whole packet is in; a packet may arrive in pieces, and
        ' several in one read
        Private Sub Port_DataReceived(ByVal sender As Object, ByVal e As IO.Ports.SerialDataReceivedEventArgs)
            SyncLock Received
                Dim Chunk(Port.BytesToRead - 1) As Byte
                Received.AddRange(Chunk.Take(Port.Read(Chunk, 0, Chunk.Length)))
                Do While Received.Count >= 2
                    Dim Length As Integer = Received(0) Or (CInt(Received(1)) << 8)
                    If Received.Count < 2 + Length Then Exit Do
                    Dim Response() As Byte = Received.GetRange(2, Length).ToArray()
                    Received.RemoveRange(0, 2 + Length)
                    RaiseEvent NewResp(Response)
                Loop
            End SyncLock
        End Sub

    End Class

End Namespace

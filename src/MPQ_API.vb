' Drives a device programmer over a comm link. Each public operation builds a byte frame that
' starts with the programmer address and a command code, sends it through MPQ_Command, and waits
' in MPQ_Response for a reply. The NewResp event handler queues replies into a fixed ring buffer,
' and MPQ_Response takes them off. Every reply is checked in the same order: length, address byte,
' response code, then status byte; a nonzero device status is returned as
' STS_PROGRAMMER_STATUS_BASE plus that byte. Program, Status and PortEnables send nothing until
' SelectProgrammer has stored a nonzero address. The queue is shared between the event thread and
' callers and guarded by SyncLock on ResponseQueue.
Imports MPQComm
Imports System.Threading

Public Class MPQ_API

    ' comm port status codes
    Public Const STS_SUCCESS = 0
    ''' <summary>
    ''' The response codes below reuse the numbers 1 to 3, so the meaning of a returned value
    ''' depends on which call produced it.
    ''' </summary>
    Public Const STS_PORTOPENFAIL = 1
    Public Const STS_ILLEGAL_COMM = 2
    Public Const STS_PORTCLOSEFAIL = 3

    ' response status codes
    Public Const STS_COMM_OPEN_FAIL = 1
    Public Const STS_COMM_RCV_FAIL = 2
    Public Const STS_COMM_XMT_FAIL = 3
    Public Const STS_COMM_RCV_TIMEOUT = 4
    Public Const STS_PROGRAMMER_NOT_SELECTED = 16
    Public Const STS_CMD_RESP_LENGTH = 18
    Public Const STS_CMD_RESP_ID = 19
    Public Const STS_RESP_ADDRESS = 20
    Public Const STS_PORT_NOT_OPEN = 21
    ''' <summary>
    ''' A device-reported status byte comes back offset by this base. For example, a status byte of
    ''' 5 is returned as &amp;H1005, which is RESP_BUSY, keeping it apart from the small local codes
    ''' above.
    ''' </summary>
    Public Const STS_PROGRAMMER_STATUS_BASE = &H1000

    ' programmer status codes
    Public Const RESP_MISSPARAM = &H1001
    Public Const RESP_BADPARAM = &H1002
    Public Const RESP_BADCMD = &H1004
    Public Const RESP_BUSY = &H1005
    Public Const RESP_BADIMAGE = &H1006
    Public Const RESP_NOIMAGE = &H1007

    ''' <summary>
    ''' These are per-port states from the Status reply. Values from &amp;H10 up are failures, which
    ''' BusyStatusUB counts as idle along with DONE and DISABLED.
    ''' </summary>
    Public Const PSTS_DONE = &H0
    Public Const PSTS_PGM = &H1
    Public Const PSTS_VFY = &H2
    Public Const PSTS_WFP = &H3
    Public Const PSTS_VCC_OK = &H4
    Public Const PSTS_DISABLED = &H5
    Public Const PSTS_READ = &H6
    Public Const PSTS_CKSM = &H7
    Public Const PSTS_EEPROM = &H8
    Public Const PSTS_EEPROM_VFY = &H9
    Public Const PSTS_RECONFIGURE = &HA

    Public Const PSTS_F_PWR = &H10
    Public Const PSTS_F_TO = &H11
    Public Const PSTS_F_VFY = &H12
    Public Const PSTS_F_ID = &H13
    Public Const PSTS_F_VCC = &H14
    Public Const PSTS_F_OCD = &H15
    Public Const PSTS_F_RESET = &H16
    Public Const PSTS_F_COUNTEXP = &H17
    Public Const PSTS_F_VFY_EEPROM = &H18
    Public Const PSTS_F_FUSES = &H19
    Public Const PSTS_F_LOCKBITS = &H1A
    Public Const PSTS_F_PGMMODE = &H1B
    Public Const PSTS_F_READPROT = &H1C
    Public Const PSTS_F_BADIMAGE = &H1D

    ' programmer port masks
    Public Const bm_PORT1 = &H1
    Public Const bm_PORT2 = &H2
    Public Const bm_PORT3 = &H4
    Public Const bm_PORT4 = &H8
    Public Const bm_PORTALL = &HF

    ' Memory Spaces
    Public Const SPACE_FLASH = &H0
    Public Const SPACE_EEPROM = &H1
    Public Const SPACE_USER = &H2

    ' Commands
    Const CMD_FWREV = &H0
    Const CMD_PROGRAM = &H4
    Const CMD_STATUS = &H5
    Const CMD_SET_PORT_DISABLE_MASK = &H7
    Const CMD_OVERLAY_DATA = &HF

    Const RESP_FWREV = &H80
    Const RESP_PROGRAM = &H84
    Const RESP_STATUS = &H85
    Const RESP_SET_PORT_DISABLE_MASK = &H87
    Const RESP_OVERLAY_DATA = &H8F

    ' transparent mode extended response codes
    Const XRESP_SELECT_MODE = &HC1
    Const XRESP_I2C_XACTION = &HC2
    Const XRESP_PS2_XACTION = &HC3
    Const XRESP_PS2_POLL = &HC4
    Const XRESP_SELECT_I2C_CLOCK = &HC5
    Const XRESP_SPI_CONFIG = &HC6
    Const XRESP_SPI_XACTION = &HC7

    ''' <summary>
    ''' This is also the array bound, giving six slots. Because the ring indexes wrap at 5, only
    ''' slots 0 to 4 are used, and each slot holds a reply of up to 1001 bytes.
    ''' </summary>
    Const RESP_Q_SIZE = 5

    ' used to track asynchronous responses
    Dim ResponseFlag As Boolean
    ''' <summary>
    ''' Holds the single reply most recently taken off the queue by MPQ_Response; the public methods
    ''' read it straight after that call.
    ''' </summary>
    Dim ResponseBuf() As Byte
    Dim ResponseQueue(RESP_Q_SIZE, 1000) As Byte
    Dim ResponseUbound(RESP_Q_SIZE) As UInt16
    ''' <summary>
    ''' Ring state: RespQin is the next slot to write, RespQout the next slot to read, and
    ''' RespQcount the number of replies waiting.
    ''' </summary>
    Dim RespQin As Int16
    Dim RespQout As Int16
    Dim RespQcount As Int16
    ''' <summary>
    ''' Zero means no programmer is selected; only a successful SelectProgrammer sets this.
    ''' </summary>
    Dim ProgrammerAddressUB As Byte

    ' the communications object
    Private WithEvents MyComm As MPQComm.MPQComm

    ' asynchronous MPQ responses
    Public Event AsyncResp(ByVal RespData() As Byte)

    ' used to count milliseconds
    Public Shared Function GetTickCount() As UInt32
        ' Environment.TickCount is a signed Int32 that wraps. Masking it as a Long turns a
        ' negative value into its unsigned 32-bit equivalent, for example -1 becomes &HFFFFFFFF,
        ' so CUInt does not overflow.
        Return CUInt(Environment.TickCount And &HFFFFFFFFL)
    End Function

    ''' <summary>
    ''' Creates a fresh comm object on each call and returns the comm object's Open result
    ''' unchanged. Close and MPQ_Command both use MyComm, which exists only after this runs. The
    ''' queue is emptied so that nothing left from an earlier session is read.
    ''' </summary>
    Public Function Open(ByVal CommPort As String) As UInt32
        ' instantiate the object
        MyComm = New MPQComm.MPQComm
        ' specify the port
        MyComm.CommPort = CommPort
        ' open the port
        Open = MyComm.Open

        ' initialize response queue
        RespQin = 0
        RespQout = 0
        RespQcount = 0

    End Function

    ''' <summary>
    ''' Returns the comm object's Close result as is.
    ''' </summary>
    Public Function Close() As UInt32
        ' close the port
        Close = MyComm.Close
    End Function

    ' gets and queues up asynchronous responses
    Public Sub Comm_Response(ByVal Response() As Byte) Handles MyComm.NewResp
        ' Runs whenever the comm object raises NewResp. The lock serializes it with the resets in
        ' MPQ_Command and the dequeue in MPQ_Response. When RESP_Q_SIZE replies are already
        ' waiting, the new reply is dropped.
        SyncLock ResponseQueue
            If (RespQcount < RESP_Q_SIZE) Then
                ' The upper bound is stored rather than the length, so a 5-byte reply records 4,
                ' matching the UBound checks the callers make.
                ResponseUbound(RespQin) = UBound(Response)
                For i As UInt32 = 0 To UBound(Response)
                    ResponseQueue(RespQin, i) = Response(i)
                Next

                ' adjust queue pointers
                RespQcount += 1
                RespQin += 1
                ' Wraps the write index, so after slot 4 the next reply goes to slot 0.
                If RespQin = RESP_Q_SIZE Then RespQin = 0
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends a firmware-revision request to the given address and adopts that address only if the
    ''' matching reply comes back. The array has bound 2, but a length of 2 is passed, so only the
    ''' address and command byte are sent.
    ''' </summary>
    Public Function SelectProgrammer(ByVal AddressUB As Byte) As UInt32
        Dim Status As UInt32
        Dim MyCommand(2) As Byte

        ' form programmer select command
        MyCommand(0) = AddressUB
        MyCommand(1) = CMD_FWREV

        ' send the command and get the response
        Status = MPQ_Command(MyCommand, 2)
        If Status = STS_SUCCESS Then
            Status = MPQ_Response(1000)

            If Status = STS_SUCCESS Then
                ' verify response
                If UBound(ResponseBuf) <> 4 Then
                    Status = STS_CMD_RESP_LENGTH
                ElseIf ResponseBuf(0) <> AddressUB Then
                    Status = STS_RESP_ADDRESS
                ElseIf ResponseBuf(1) <> RESP_FWREV Then
                    Status = STS_CMD_RESP_ID
                ElseIf ResponseBuf(2) <> STS_SUCCESS Then
                    ' For example, a status byte of 4 yields &H1004, which is RESP_BADCMD.
                    Status = STS_PROGRAMMER_STATUS_BASE + ResponseBuf(2)
                End If

            End If

            ' mark this programmer as selected
            If Status = STS_SUCCESS Then ProgrammerAddressUB = AddressUB
        End If

        SelectProgrammer = Status
    End Function

    ''' <summary>
    ''' Frame layout: address, command, zero-based image index, memory space, four address bytes,
    ''' length, then LengthUB data bytes. DataUB must hold at least LengthUB bytes.
    ''' </summary>
    Public Function OverlayData(ByVal ImageUB As Byte, ByVal MemorySpaceUB As Byte, ByVal AddressUL As UInt32, ByVal LengthUB As Byte, ByVal DataUB() As Byte) As UInt32
        Dim BufIdx As UInt16
        Dim DataIdx As UInt16

        Dim Status As UInt32
        Dim MyCommand(256) As Byte
        Dim AddressBytes() As Byte

        ' build the command buffer
        MyCommand(0) = ProgrammerAddressUB
        MyCommand(1) = CMD_OVERLAY_DATA
        ' The caller gives 1-based image numbers; an ImageUB of 0 gives -1, which does not fit in
        ' a Byte and raises an overflow.
        MyCommand(2) = ImageUB - 1
        MyCommand(3) = MemorySpaceUB

        ' format the address
        AddressBytes = BitConverter.GetBytes(AddressUL)
        BufIdx = 4

        For DataIdx = 0 To 3
            MyCommand(BufIdx) = AddressBytes(DataIdx)
            BufIdx = BufIdx + 1
        Next

        ' store length
        MyCommand(BufIdx) = LengthUB
        BufIdx = BufIdx + 1

        ' store data
        For DataIdx = 0 To LengthUB - 1
            MyCommand(BufIdx) = DataUB(DataIdx)
            BufIdx = BufIdx + 1
        Next

        ' BufIdx now equals the number of bytes written, which is 9 plus LengthUB.
        Status = MPQ_Command(MyCommand, BufIdx)

        If Status = STS_SUCCESS Then
            Status = MPQ_Response(1000)
            If (Status = STS_SUCCESS) Then
                ' verify response
                If UBound(ResponseBuf) <> 2 Then
                    Status = STS_CMD_RESP_LENGTH
                ElseIf ResponseBuf(0) <> ProgrammerAddressUB Then
                    Status = STS_RESP_ADDRESS
                ElseIf ResponseBuf(1) <> RESP_OVERLAY_DATA Then
                    Status = STS_CMD_RESP_ID
                ElseIf ResponseBuf(2) <> STS_SUCCESS Then
                    Status = STS_PROGRAMMER_STATUS_BASE + ResponseBuf(2)
                End If
            End If
        End If

        OverlayData = Status
    End Function

    ''' <summary>
    ''' Starts programming the given image on the selected programmer. Only the first 3 of the 4
    ''' array bytes are sent, and the reply is checked in the same way as OverlayData.
    ''' </summary>
    Public Function Program(ByVal ImageUB As Byte) As UInt32
        Dim Status As UInt32
        Dim MyCommand(3) As Byte

        ' form the program command
        If ProgrammerAddressUB = 0 Then
            Status = STS_PROGRAMMER_NOT_SELECTED
        Else
            MyCommand(0) = ProgrammerAddressUB
            MyCommand(1) = CMD_PROGRAM
            MyCommand(2) = ImageUB - 1

            Status = MPQ_Command(MyCommand, 3)

            If (Status = STS_SUCCESS) Then
                Status = MPQ_Response(1000)
                If (Status = STS_SUCCESS) Then
                    ' verify response
                    If UBound(ResponseBuf) <> 2 Then
                        Status = STS_CMD_RESP_LENGTH
                    ElseIf ResponseBuf(0) <> ProgrammerAddressUB Then
                        Status = STS_RESP_ADDRESS
                    ElseIf ResponseBuf(1) <> RESP_PROGRAM Then
                        Status = STS_CMD_RESP_ID
                    ElseIf ResponseBuf(2) <> STS_SUCCESS Then
                        Status = STS_PROGRAMMER_STATUS_BASE + ResponseBuf(2)
                    End If
                End If
            End If
        End If

        Program = Status
    End Function

    ''' <summary>
    ''' Asks for per-port state. A 7-byte reply carries the states for ports 1 to 4 in bytes 3 to 6,
    ''' and these are copied into PortStatusUB(1) to PortStatusUB(4), so the caller's array needs an
    ''' upper bound of at least 4. PortStatusUB is filled only on success.
    ''' </summary>
    Public Function Status(ByRef PortStatusUB() As Byte) As UInt32
        Dim idx As Byte
        Dim StatusUL As UInt32
        Dim MyCommand(2) As Byte

        ' form the Status command
        If ProgrammerAddressUB = 0 Then
            StatusUL = STS_PROGRAMMER_NOT_SELECTED
        Else
            MyCommand(0) = ProgrammerAddressUB
            MyCommand(1) = CMD_STATUS
            StatusUL = MPQ_Command(MyCommand, 2)

            If (StatusUL = STS_SUCCESS) Then
                StatusUL = MPQ_Response(1000)
                If (StatusUL = STS_SUCCESS) Then
                    ' verify response
                    If UBound(ResponseBuf) <> 6 Then
                        StatusUL = STS_CMD_RESP_LENGTH
                    ElseIf ResponseBuf(0) <> ProgrammerAddressUB Then
                        StatusUL = STS_RESP_ADDRESS
                    ElseIf ResponseBuf(1) <> RESP_STATUS Then
                        StatusUL = STS_CMD_RESP_ID
                    ElseIf ResponseBuf(2) <> STS_SUCCESS Then
                        StatusUL = STS_PROGRAMMER_STATUS_BASE + ResponseBuf(2)
                    End If
                End If

                ' load up return values
                If (StatusUL = STS_SUCCESS) Then
                    ' Element 0 becomes the count of busy ports. For example, states Programming,
                    ' Done, Disabled and F_VFY give 1+0+0+0 = 1.
                    PortStatusUB(0) = 0
                    For idx = 0 To 3
                        PortStatusUB(idx + 1) = ResponseBuf(idx + 3)
                        PortStatusUB(0) += BusyStatusUB(ResponseBuf(idx + 3))
                    Next
                End If
            End If
        End If

        ' Inside a function, its own name is the return value, so this assignment sets the result
        ' rather than making a call.
        Status = StatusUL

    End Function

    ''' <summary>
    ''' Takes a mask of ports to enable, using the bm_PORT bits.
    ''' </summary>
    Public Function PortEnables(ByVal bmEnablesUB As Byte) As UInt32
        Dim Status As UInt32
        Dim MyCommand(3) As Byte

        ' form the Port Enable command
        If ProgrammerAddressUB = 0 Then
            Status = STS_PROGRAMMER_NOT_SELECTED
        Else
            MyCommand(0) = ProgrammerAddressUB
            MyCommand(1) = CMD_SET_PORT_DISABLE_MASK
            'MPQ API takes enables, MPQ command takes disables
            MyCommand(2) = (bmEnablesUB Xor bm_PORTALL) And bm_PORTALL

            Status = MPQ_Command(MyCommand, 3)

            If (Status = STS_SUCCESS) Then
                Status = MPQ_Response(1000)
                If (Status = STS_SUCCESS) Then
                    ' verify response
                    If UBound(ResponseBuf) <> 2 Then
                        Status = STS_CMD_RESP_LENGTH
                    ElseIf ResponseBuf(0) <> ProgrammerAddressUB Then
                        Status = STS_RESP_ADDRESS
                    ElseIf ResponseBuf(1) <> RESP_SET_PORT_DISABLE_MASK Then
                        Status = STS_CMD_RESP_ID
                    ElseIf ResponseBuf(2) <> STS_SUCCESS Then
                        Status = STS_PROGRAMMER_STATUS_BASE + ResponseBuf(2)
                    End If
                End If

            End If
        End If

        PortEnables = Status

    End Function

    ''' <summary>
    ''' A PortStatus of 1 is treated as open. A success result means only that the command was
    ''' posted, not that it was answered.
    ''' </summary>
    Private Function MPQ_Command(ByVal command() As Byte, ByVal CmdLength As UInt32) As UInt32

        ' make sure the port is open
        If (MyComm.PortStatus <> 1) Then
            MPQ_Command = STS_PORT_NOT_OPEN
        Else
            MPQ_Command = STS_SUCCESS
            ResponseFlag = False

            ' drop replies that arrived late for earlier commands
            SyncLock ResponseQueue
                RespQin = 0
                RespQout = 0
                RespQcount = 0
            End SyncLock

            ' send the command
            MyComm.PostCommand(command, CmdLength)

        End If

    End Function

    ''' <summary>
    ''' Spins until the event handler has queued a reply or RespTimer milliseconds have passed.
    ''' Thread.Sleep(0) gives up the rest of the time slice so other ready threads can run. On
    ''' timeout ResponseBuf is left unchanged, and callers do not read it in that case.
    ''' </summary>
    Private Function MPQ_Response(ByVal RespTimer As UInt32) As UInt32

        Dim TimeoutCount As UInt32
        Dim Cursor As UInt16

        ' wait for data
        TimeoutCount = GetTickCount() + RespTimer
        Do While (RespQcount = 0)
            Thread.Sleep(0)
            If (GetTickCount() > TimeoutCount) Then
                ' timeout
                MPQ_Response = STS_COMM_RCV_TIMEOUT
                Exit Function
            End If
        Loop
        ' Takes the oldest response queued since the command was sent.
        SyncLock ResponseQueue
            ' Sizing the buffer to the stored upper bound makes UBound(ResponseBuf) equal the
            ' reply's own UBound, which is what the callers check.
            ReDim ResponseBuf(ResponseUbound(RespQout))
            For Cursor = 0 To ResponseUbound(RespQout)
                ResponseBuf(Cursor) = ResponseQueue(RespQout, Cursor)
            Next

            ' adjust queue pointers
            RespQcount -= 1
            RespQout += 1
            If (RespQout = RESP_Q_SIZE) Then RespQout = 0
        End SyncLock

        MPQ_Response = STS_SUCCESS

    End Function

    ''' <summary>
    ''' Returns 0 for done, disabled and every failure code, and 1 for any other value, including
    ''' active states and unknown codes. This lets Status sum the results into a busy-port count.
    ''' </summary>
    Private Function BusyStatusUB(ByVal StatusUB As Byte) As Byte
        Dim MyStatus As Byte

        Select Case StatusUB
            Case PSTS_DONE
                MyStatus = PSTS_DONE
            Case PSTS_DISABLED
                MyStatus = PSTS_DONE
            Case PSTS_F_PWR
                MyStatus = PSTS_DONE
            Case PSTS_F_TO
                MyStatus = PSTS_DONE
            Case PSTS_F_VFY
                MyStatus = PSTS_DONE
            Case PSTS_F_ID
                MyStatus = PSTS_DONE
            Case PSTS_F_VCC
                MyStatus = PSTS_DONE
            Case PSTS_F_OCD
                MyStatus = PSTS_DONE
            Case PSTS_F_RESET
                MyStatus = PSTS_DONE
            Case PSTS_F_COUNTEXP
                MyStatus = PSTS_DONE
            Case PSTS_F_VFY_EEPROM
                MyStatus = PSTS_DONE
            Case PSTS_F_FUSES
                MyStatus = PSTS_DONE
            Case PSTS_F_LOCKBITS
                MyStatus = PSTS_DONE
            Case PSTS_F_PGMMODE
                MyStatus = PSTS_DONE
            Case PSTS_F_READPROT
                MyStatus = PSTS_DONE
            Case PSTS_F_BADIMAGE
                MyStatus = PSTS_DONE
            Case Else
                MyStatus = 1
        End Select

        BusyStatusUB = MyStatus

    End Function

    ''' <summary>
    ''' Maps a raw per-port state byte, such as PortStatusUB(1) to PortStatusUB(4), to display text.
    ''' Unlisted values give "UNKNOWN"; the STS_ and RESP_ return codes are not handled here.
    ''' </summary>
    Public Function StatusDecode(ByVal statusUB As Byte) As String
        Dim Mystatus As String

        Select Case statusUB
            Case PSTS_DONE
                Mystatus = "Done"
            Case PSTS_PGM
                Mystatus = "Programming"
            Case PSTS_VFY
                Mystatus = "Verifying"
            Case PSTS_WFP
                Mystatus = "Waiting for Power"
            Case PSTS_VCC_OK
                Mystatus = "VCC OK"
            Case PSTS_DISABLED
                Mystatus = "Disabled"
            Case PSTS_READ
                Mystatus = "Reading Device"
            Case PSTS_CKSM
                Mystatus = "Checksum"
            Case PSTS_EEPROM
                Mystatus = "Programming EEPROM"
            Case PSTS_EEPROM_VFY
                Mystatus = "Verifying EEPROM"
            Case PSTS_RECONFIGURE
                Mystatus = "Reconfiguring"
            Case PSTS_F_PWR
                Mystatus = "Failed - No Power"
            Case PSTS_F_TO
                Mystatus = "Failed - Device Timeout"
            Case PSTS_F_VFY
                Mystatus = "Verify Fail"
            Case PSTS_F_ID
                Mystatus = "Device ID Failed"
            Case PSTS_F_VCC
                Mystatus = "Failed - VCC Present"
            Case PSTS_F_OCD
                Mystatus = "Failed - OCD Comm"
            Case PSTS_F_RESET
                Mystatus = "Fail - Reset Asserted"
            Case PSTS_F_COUNTEXP
                Mystatus = "Failed - Count Expired"
            Case PSTS_F_VFY_EEPROM
                Mystatus = "EEPROM Verify Failed"
            Case PSTS_F_FUSES
                Mystatus = "Fuse Verify Fail"
            Case PSTS_F_LOCKBITS
                Mystatus = "Lock Bits Verify Fail"
            Case PSTS_F_PGMMODE
                Mystatus = "Serial Comm Failed"
            Case PSTS_F_READPROT
                Mystatus = "Read Protected"
            Case PSTS_F_BADIMAGE
                Mystatus = "Bad Image"
            Case Else
                Mystatus = "UNKNOWN"
        End Select

        StatusDecode = Mystatus

    End Function

End Class

Imports Xunit
Imports MPQ = MPQ_API.MPQ_API

' Each test drives MPQ_API through the real MPQComm link against an in-process stand-in programmer
' at address 1.
Public Class MPQ_APITests

    Private ReadOnly Programmer As New MPQProgrammer.MPQProgrammer
    Private ReadOnly Api As New MPQ

    Private Sub OpenAndSelect()
        Assert.Equal(CUInt(MPQ.STS_SUCCESS), Api.Open(Programmer.PortName))
        Assert.Equal(CUInt(MPQ.STS_SUCCESS), Api.SelectProgrammer(1))
    End Sub

    <Fact>
    Public Sub OpenReportsPortsThatCannotBeUsed()
        ' MPQComm.Open gives STS_ILLEGAL_COMM when the SerialPort constructor rejects the name, as
        ' with an empty one, and STS_PORTOPENFAIL when a name is accepted but opening fails.
        Assert.Equal(CUInt(MPQ.STS_PORTOPENFAIL), Api.Open("/dev/no-such-port"))
        Assert.Equal(CUInt(MPQ.STS_ILLEGAL_COMM), Api.Open(""))
    End Sub

    <Fact>
    Public Sub OpenAndCloseARealPort()
        Assert.Equal(CUInt(MPQ.STS_SUCCESS), Api.Open(Programmer.PortName))
        Assert.Equal(CUInt(MPQ.STS_SUCCESS), Api.Close())
        Assert.Equal(CUInt(MPQ.STS_PORT_NOT_OPEN), Api.SelectProgrammer(1))
        ' A second Close fails because MPQComm.Close checks PortStatus, which is 0 once the port
        ' is closed.
        Assert.Equal(CUInt(MPQ.STS_PORTCLOSEFAIL), Api.Close())
    End Sub

    <Fact>
    Public Sub SelectProgrammerFindsOnlyTheAddressThatAnswers()
        Api.Open(Programmer.PortName)
        Assert.Equal(CUInt(MPQ.STS_SUCCESS), Api.SelectProgrammer(1))
        Assert.Equal(CUInt(MPQ.STS_COMM_RCV_TIMEOUT), Api.SelectProgrammer(2))
        ' address 2 answers after the timeout; its late reply is not taken for the next command's
        Api.Comm_Response({2, &H80, 0, 1, 0})
        Assert.Equal(CUInt(MPQ.STS_SUCCESS), Api.SelectProgrammer(1))
    End Sub

    <Fact>
    Public Sub OverlayDataLandsInThatImageAndSpace()
        OpenAndSelect()
        ' 248 bytes, the most one call takes, make a 257-byte packet
        Dim Data() As Byte = Enumerable.Range(0, 248).Select(Function(i) CByte(i Xor &H5A)).ToArray()
        ' Image 2 is read back from Memory index 1, and the bytes land at addresses &H10203
        ' through &H102FA.
        Assert.Equal(CUInt(MPQ.STS_SUCCESS), Api.OverlayData(2, MPQ.SPACE_EEPROM, &H10203, 248, Data))
        Dim Stored = Programmer.Memory(1, MPQ.SPACE_EEPROM)
        Assert.Equal(Data, Enumerable.Range(&H10203, 248).Select(Function(a) Stored(a)).ToArray())
        Assert.Equal(CUInt(MPQ.RESP_BADPARAM), Api.OverlayData(9, MPQ.SPACE_FLASH, 0, 1, {1}))
    End Sub

    <Fact>
    Public Sub ProgramRunsThePortsToDone()
        Api.Open(Programmer.PortName)
        Assert.Equal(CUInt(MPQ.STS_PROGRAMMER_NOT_SELECTED), Api.Program(1))
        Api.SelectProgrammer(1)
        Assert.Equal(CUInt(MPQ.RESP_NOIMAGE), Api.Program(1))
        Api.OverlayData(1, MPQ.SPACE_FLASH, 0, 3, {1, 2, 3})
        Assert.Equal(CUInt(MPQ.STS_SUCCESS), Api.Program(1))
        Dim Ports(4) As Byte
        Assert.Equal(CUInt(MPQ.STS_SUCCESS), Api.Status(Ports))
        Assert.Equal({4, MPQ.PSTS_PGM, MPQ.PSTS_PGM, MPQ.PSTS_PGM, MPQ.PSTS_PGM}, Ports.Select(Function(p) CInt(p)))
        Api.Status(Ports)
        Assert.Equal({4, MPQ.PSTS_VFY, MPQ.PSTS_VFY, MPQ.PSTS_VFY, MPQ.PSTS_VFY}, Ports.Select(Function(p) CInt(p)))
        Api.Status(Ports)
        Assert.Equal({0, MPQ.PSTS_DONE, MPQ.PSTS_DONE, MPQ.PSTS_DONE, MPQ.PSTS_DONE}, Ports.Select(Function(p) CInt(p)))
    End Sub

    <Fact>
    Public Sub PortEnablesKeepsTheOthersDisabled()
        OpenAndSelect()
        Api.OverlayData(1, MPQ.SPACE_FLASH, 0, 1, {1})
        ' Ports missing from the mask, here 2 and 4, are disabled, and Program leaves them so.
        Assert.Equal(CUInt(MPQ.STS_SUCCESS), Api.PortEnables(MPQ.bm_PORT1 Or MPQ.bm_PORT3))
        Dim Ports(4) As Byte
        Api.Status(Ports)
        Assert.Equal({0, MPQ.PSTS_DONE, MPQ.PSTS_DISABLED, MPQ.PSTS_DONE, MPQ.PSTS_DISABLED}, Ports.Select(Function(p) CInt(p)))
        Api.Program(1)
        Api.Status(Ports)
        Assert.Equal({2, MPQ.PSTS_PGM, MPQ.PSTS_DISABLED, MPQ.PSTS_PGM, MPQ.PSTS_DISABLED}, Ports.Select(Function(p) CInt(p)))
    End Sub

    <Fact>
    Public Sub StatusDecodeNamesTheCodes()
        Assert.Equal("Done", Api.StatusDecode(MPQ.PSTS_DONE))
        Assert.Equal("Disabled", Api.StatusDecode(MPQ.PSTS_DISABLED))
        Assert.Equal("Bad Image", Api.StatusDecode(MPQ.PSTS_F_BADIMAGE))
        ' &HB has no name, so the decode falls back to "UNKNOWN".
        Assert.Equal("UNKNOWN", Api.StatusDecode(&HB))
    End Sub

End Class

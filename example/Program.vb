' The library's example: dotnet run --project example -- PORT FILE [ADDRESS]
' writes FILE into image 1's flash of the programmer at ADDRESS (1 by default) and programs it on
' every port, printing each step's status code.
Module Program

    Dim Api As New MPQ_API.MPQ_API

    Function Main(ByVal Args() As String) As Integer
        Dim Data() As Byte = IO.File.ReadAllBytes(Args(1))
        If Not Check("Open", Api.Open(Args(0))) Then Return 1
        If Not Check("SelectProgrammer", Api.SelectProgrammer(If(Args.Length > 2, CByte(Args(2)), 1))) Then Return 1
        ' one OverlayData call takes at most 248 bytes
        For Offset = 0 To Data.Length - 1 Step 248
            Dim Piece() As Byte = Data.Skip(Offset).Take(248).ToArray()
            If Not Check("OverlayData at " & Offset, Api.OverlayData(1, MPQ_API.MPQ_API.SPACE_FLASH, Offset, Piece.Length, Piece)) Then Return 1
        Next
        If Not Check("PortEnables", Api.PortEnables(MPQ_API.MPQ_API.bm_PORTALL)) Then Return 1
        If Not Check("Program", Api.Program(1)) Then Return 1
        Dim Ports(4) As Byte
        Do
            If Not Check("Status", Api.Status(Ports)) Then Return 1
            For Port = 1 To 4
                Console.WriteLine("  port " & Port & ": " & Api.StatusDecode(Ports(Port)))
            Next
        Loop While Ports(0) > 0
        Return If(Check("Close", Api.Close()), 0, 1)
    End Function

    ' prints a step's status code, a nonzero one in hex, and tells whether it is STS_SUCCESS
    Function Check(ByVal StepName As String, ByVal Code As UInt32) As Boolean
        Console.WriteLine(StepName & ": " & If(Code = 0, "0", "&H" & Hex(Code)))
        Return Code = MPQ_API.MPQ_API.STS_SUCCESS
    End Function

End Module

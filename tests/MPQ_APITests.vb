Imports Xunit

Public Class MPQ_APITests

    <Fact>
    Public Sub OpenReportsPortsThatCannotBeUsed()
        Dim Api As New MPQ_API.MPQ_API
        Assert.Equal(CUInt(MPQ_API.MPQ_API.STS_PORTOPENFAIL), Api.Open("/dev/no-such-port"))
        Assert.Equal(CUInt(MPQ_API.MPQ_API.STS_ILLEGAL_COMM), Api.Open(""))
    End Sub

End Class

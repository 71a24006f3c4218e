Imports Mitetia.Pki.Identity.Pi2.Common

''' <summary>J28 CMisc: deflate and base conversion.</summary>
Public Class MiscTests

    <Fact>
    Public Sub DeflateInflateRoundTrip()
        ' 500 comma-joined numbers ("0,1,...,499") give repetitive text that deflate must make
        ' shorter, and inflate must return byte for byte.
        Dim aByte = Text.Encoding.UTF8.GetBytes(String.Join(",", Enumerable.Range(0, 500)))
        Dim aByteDeflated = CMisc.Deflate(aByte)
        Assert.True(aByteDeflated.Length < aByte.Length)
        Assert.Equal(aByte, CMisc.Inflate(aByteDeflated))
    End Sub

    <Fact>
    Public Sub BaseConvertSkipsForeignCharactersAndPads()
        Assert.Equal("11111111", CMisc.gBaseConvert("ff", 16, 2, 0))
        ' The hyphen is skipped, so "FF" is 255, padded with zeros to width 5.
        Assert.Equal("00255", CMisc.gBaseConvert("F-F", 16, 10, 5))
        ' 123456 = 2·36³ + 23·36² + 9·36 + 12, i.e. digits 2, N, 9, C; a pad of 2 is shorter than
        ' the result and changes nothing.
        Assert.Equal("2N9C", CMisc.gBaseConvert("123456", 10, 36, 2))
        Assert.Equal("000", CMisc.gBaseConvert("0", 10, 2, 3))
    End Sub
End Class
